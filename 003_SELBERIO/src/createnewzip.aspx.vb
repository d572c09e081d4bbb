Imports dzlib.CDZIPLib.CDZipNET
Imports System.IO
Imports System.Text
Public Class createnewzip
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
      If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub
      If Not Session("SK_CURRENT_FOLDER").CanZip Then Exit Sub
      Response.Expires = -1
      Response.CacheControl = "No-cache"
      ' With select set, the named archive is only remembered as the target; nothing is created.
      If Request.QueryString("select") <> "" Then
         Session("SK_ZIP_NAME") = Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & Main.DeleteDangerouseRoots(Request.Form("zipname"))
         Response.Redirect("list.aspx")
      End If

      Dim zip As New dzlib.CDZIPLib.CDZipNET
      Dim sZipName As String

      Dim fs As FileStream
      Dim info As [Byte]()

      Dim UsedSize As Double
      If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
         Try
            ' The whole root's used size is measured only when a limit exists.
            UsedSize = Main.GetItemSize(Session("SK_ROOT"))
         Catch exp As Exception
            Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "CANT_GET_SIZE_OF_ROOT") & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & exp.Message
            Response.Redirect("list.aspx")
         End Try
      End If


      ' Zero means no limit; otherwise used space plus 194 must stay below it, so 900 used under
      ' 1000 gives 1094 and is refused.
      If Session("SK_CURRENT_FOLDER").Quota = 0 Or (Session("SK_CURRENT_FOLDER").Quota <> 0 And UsedSize + 194 < Session("SK_CURRENT_FOLDER").Quota) Then
         sZipName = Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & Main.DeleteDangerouseRoots(Request.Form("zipname"))
         ' The archive's first entry is written in a folder of this session's under TEMPDIR, so
         ' that a user's own first.txt in the current folder is left alone.
         Dim ScratchDir As String = Main.TEMPDIR & Session.SessionID
         Try
            Main.GoodCreateDirectory(ScratchDir, 0)
            fs = New FileStream(ScratchDir & "\first.txt", FileMode.Create, FileAccess.ReadWrite)
            fs.Position = 0
            info = Encoding.ASCII.GetBytes(Main.reklama)
            fs.Write(info, 0, info.Length)
         Catch exp As Exception
            If Not fs Is Nothing Then fs.Close()
            Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("CREATENEWZIP", "CANT_CREATE") & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & exp.Message
            Response.Redirect("list.aspx")
         Finally
            If Not fs Is Nothing Then fs.Close()
         End Try
         zip.QuietFlag = True
         zip.AllQuiet = True
         zip.WaitSeconds = 30
         zip.ZIPFile = sZipName
         ' Quoted so a path with spaces stays one item; first.txt becomes the archive's only
         ' entry.
         zip.ItemList = """" & ScratchDir & "\first.txt"""
         zip.RecurseFlag = False
         zip.CompressionFactor = Main.ZIPCOMPRESSIONFACTOR
         zip.NoDirectoryEntriesFlag = True
         zip.NoDirectoryNamesFlag = True
         ' All options must be set before this action, and ErrorCode is read after it.
         zip.ActionDZ = dzlib.CDZIPLib.CDZipNET.DZACTION.DZACTION_ADD
         Session("SK_ERROR_MESSAGE") = Main.ZipErrorMessage(zip.ErrorCode)
         If Session("SK_ERROR_MESSAGE") = "" AndAlso Request.QueryString("dontsavefilename") = "" Then Session("SK_ZIP_NAME") = sZipName
         ' The temporary folder is removed whatever the zip result; a failed delete is ignored so it
         ' cannot replace the zip error.
         If Directory.Exists(ScratchDir) Then
            Try
               Directory.Delete(ScratchDir, True)
            Catch exp As Exception
            End Try
         End If
      Else
         Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("CREATENEWZIP", "CANT_CREATE_QUOTA")
      End If
      zip = Nothing

      ' The page stays only when there is no error and dontredirect is given.
      If Session("SK_ERROR_MESSAGE") <> "" Or Request.QueryString("dontredirect") = "" Then Response.Redirect("list.aspx")
   End Sub
End Class
