Imports System.IO

''' <summary>
''' Copies ("Copy") or moves ("Cut") the items that copy.aspx or cut.aspx put in the buffer into
''' the current folder, then returns to the list. A failure on one item is added to the messages
''' and does not stop the rest.
''' </summary>
Public Class paste
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub

        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_ERROR_MESSAGE") = ""

        Dim RootSize As Long
        If Session("SK_CURRENT_FOLDER").Quota <> 0 Then RootSize = GetItemSize(Session("SK_ROOT"))

        For Each Item As String In Session("SK_ITEMS_IN_BUFFER")
            Dim Target As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & GetName(Item)
            If Not File.Exists(Item) And Not Directory.Exists(Item) Then
                Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), GetName(Item))
            ElseIf File.Exists(Target) Or Directory.Exists(Target) Then
                Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_ALREADY_EXISTS"), GetName(Item))
            Else
                ' A cut inside this root moves bytes that the root already counts.
                Dim ItemSize As Long = 0
                If Session("SK_CURRENT_FOLDER").Quota <> 0 And (Session("SK_LAST_TASK") <> "Cut" Or Not Item.StartsWith(Session("SK_ROOT"))) Then ItemSize = GetItemSize(Item)
                If Session("SK_CURRENT_FOLDER").Quota = 0 Or RootSize + ItemSize < Session("SK_CURRENT_FOLDER").Quota Then
                    Try
                        If Session("SK_LAST_TASK") = "Cut" Then
                            If File.Exists(Item) Then File.Move(Item, Target) Else Directory.Move(Item, Target)
                        ElseIf File.Exists(Item) Then
                            File.Copy(Item, Target)
                        Else
                            CopyFolder(Item, Target, False)
                        End If
                        RootSize += ItemSize
                    Catch ex As Exception
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "ERROR_WHILE_COPYING"), GetName(Item)) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                    End Try
                Else
                    Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("PASTE", "MORE_THAN_QUOTA"), GetName(Item))
                End If
            End If
        Next

        ' Cut items are gone from where they were, so the buffer is emptied. Copied ones can be
        ' pasted again.
        If Session("SK_LAST_TASK") = "Cut" Then Session("SK_ITEMS_IN_BUFFER").Clear()
        Response.Redirect("list.aspx")
    End Sub

End Class
