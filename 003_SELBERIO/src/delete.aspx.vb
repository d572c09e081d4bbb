' Deletes the files and folders that a posted form marks for deletion in the session's current
' directory, then sends the browser back to list.aspx. Page_Load walks numbered form fields and
' builds each target path from session values. It removes each item, clearing a read-only
' attribute first when the current folder allows it. Refusals and failures are appended as
' localized text to Session("SK_ERROR_MESSAGE") instead of stopping the loop, so one bad item does
' not block the others.
Imports System.IO

Public Class delete
  Inherits System.Web.UI.Page

#Region " Code généré par le Concepteur Web Form "

  'REMARQUE : la déclaration de procédure suivante est requise par le Concepteur Web Form
  'Elle peut être modifiée à l'aide du Concepteur Web Form.  Ne la modifiez pas à l'aide de l'éditeur de code.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  'REMARQUE : la déclaration d'espace réservé suivante est requise par le Concepteur Web Form.
  'Ne pas supprimer ou déplacer.
  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN : la méthode d'appel requise par le Concepteur Web Form
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    InitializeComponent()
  End Sub

#End Region

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim objFolder As IO.DirectoryInfo
    Dim objFile As IO.FileInfo
    Dim I As Integer
    Dim strTmpFile As String

    ' An empty SK_ROOT means the session was never set up, so the user is sent to logoff before
    ' any path is built from it.
    If Session("SK_ROOT") = "" Then
      Response.Redirect("logoff.aspx")
    End If

    ' Without modify rights nothing is deleted and the redirect to list.aspx at the end is never
    ' reached.
    If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub

    Response.Expires = -1
    Response.CacheControl = "No-cache"

    ' Cleared here so the list page shows only this batch's messages.
    Session("SK_ERROR_MESSAGE") = ""

    I = 0

    ' Each row N posts a flag "idN" and a name "iN", and the loop stops at the first empty idN, so
    ' rows must be numbered from 0 with no gaps. For example, id0=1, id1=0 and no id2 checks two
    ' rows but deletes only row 0.
    Do Until Request.Form("id" & CStr(I)) = ""

      If Request.Form("id" & CStr(I)) = "1" Then

        strTmpFile = DeleteDangerouseRoots(Request.Form("i" & CStr(I)))

        ' A name is tried as a file before it is tried as a folder, so a name that matches neither
        ' falls through to the not-found message.
        If File.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile) Then

          Try
            objFile = New FileInfo(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile)

            If objFile.Attributes And FileAttributes.ReadOnly Then

              If Session("SK_CURRENT_FOLDER").CanSetAttrib Then

                ' Subtracting the flag is correct only because the enclosing test has already
                ' confirmed that the bit is set.
                objFile.Attributes -= FileAttributes.ReadOnly
                File.Delete(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile)
              Else
                Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & String.Format(Session("SK_LANGUAGE").GetText("DELETE", "CANT_DELETE_READONLY"), strTmpFile)
              End If
            Else
              File.Delete(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile)
            End If

          Catch e1 As Exception
            Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & String.Format(Session("SK_LANGUAGE").GetText("DELETE", "ERROR_WHILE_DELETING_FILE"), strTmpFile) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & e1.Message
          End Try

        ElseIf Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile) Then

          Try
            objFolder = New IO.DirectoryInfo(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile)

            If objFolder.Attributes And FileAttributes.ReadOnly Then

              If Session("SK_CURRENT_FOLDER").CanSetAttrib Then

                objFolder.Attributes -= FileAttributes.ReadOnly
                ' The True argument deletes the folder together with everything inside it.
                Directory.Delete(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile, True)
              Else
                Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & String.Format(Session("SK_LANGUAGE").GetText("DELETE", "CANT_DELETE_READONLY"), strTmpFile)
              End If
            Else
              Directory.Delete(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & strTmpFile, True)
            End If

          Catch e2 As Exception
            Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & String.Format(Session("SK_LANGUAGE").GetText("DELETE", "ERROR_WHILE_DELETING_FOLDER"), strTmpFile) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & e2.Message
          End Try
        Else

          Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), strTmpFile)

        End If

      End If

      I += 1
    Loop

    Response.Redirect("list.aspx")

  End Sub

End Class
