Imports System.IO
Imports System.DirectoryServices
Public Class createnewfolder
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
         ' Redirect ends the request, so nothing below runs without a root.
         Response.Redirect("logoff.aspx")
      End If
      ' Either modify or upload rights are enough to create a folder.
      If Not Session("SK_CURRENT_FOLDER").CanModify And Not Session("SK_CURRENT_FOLDER").CanUpload Then Exit Sub

      Response.Expires = -1
      Response.CacheControl = "No-cache"
      Dim newfoldername As String
      newfoldername = Main.DeleteDangerouseRoots(Request.Form("newfoldername"))

      ' A file or folder already using the name blocks creation.
      If Not Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfoldername) And Not File.Exists(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfoldername) Then
         Try
            Main.GoodCreateDirectory(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & newfoldername, 0)
         Catch ex As Exception
            ' The raw exception text is stored for display on the list.
            Session("SK_ERROR_MESSAGE") = ex.Message
         End Try
      Else
         Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("CREATENEWFOLDER", "ALREADY_EXISTS"), newfoldername)
      End If
      Response.Redirect("list.aspx")
   End Sub

End Class
