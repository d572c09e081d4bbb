Imports System.IO
Imports System.DirectoryServices
Public Class createnewfile
   Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

   'This call is required by the Web Form Designer.
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub

   'NOTE: The following placeholder declaration is required by the Web Form Designer.
   'Do not delete or move it.
   Private designerPlaceholderDeclaration As System.Object

   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
   End Sub

#End Region

   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      'Put user code to initialize the page here
      If Session("SK_ROOT") = "" Then
         Response.Redirect("logoff.aspx")
      End If
      ' Without modify rights the page stops here, setting no error and not returning to the list.
      If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub

      Response.Expires = -1
      Response.cachecontrol = "No-cache"
      Dim newfilename As String
      newfilename = Main.DeleteDangerouseRoots(Request.Form("newfilename"))

      ' Both checks are needed: File.Exists is false for a folder, and File.Create would overwrite
      ' an existing file.
      If Not File.Exists(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfilename) And Not Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfilename) Then

         'Beta8 - if Is filename OK then create file else don't create file
         If Not Main.IsUnuploaded(newfilename, Session("SK_CURRENT_FOLDER").Unuploaded) Then
            Dim fs As FileStream
            Try
               fs = File.Create(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfilename)
            Catch ex As Exception
               Session("SK_ERROR_MESSAGE") = ex.Message
            Finally
               ' fs stays Nothing when Create throws; closing it leaves an empty file with no open
               ' handle.
               If Not fs Is Nothing Then fs.Close()
            End Try
         Else
            Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("CREATENEWFILE", "CANT_USE_EXT")
         End If

      Else
         Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("CREATENEWFILE", "ALREADY_EXISTS"), newfilename)
      End If

      ' Every outcome, success or stored error, returns to the file list.
      Response.Redirect("list.aspx")
   End Sub

End Class
