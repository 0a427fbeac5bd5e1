Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Public Class DownloadReport
    Inherits System.Web.UI.Page

    Sub Main()
        Dim FileReader As System.IO.TextReader
        Dim FileBinaryReader As System.IO.BinaryReader
        Dim FileStream As System.IO.FileStream

        ' Without a logged-on user ID in session, the response is cleared and the logon page is
        ' rendered in its place, and nothing is downloaded.
        If Session("User.UserID") = "" Then
            Response.Clear()
            Server.Execute("Logon.aspx")
            Exit Sub
        End If

        If Session("DownloadFileName") <> "" Then
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/octet-stream"
            ' The browser's suggested file name is OutputFileName followed by OutputFileExtension,
            ' for example "Sales" and ".xls" give "Sales.xls".
            Response.AppendHeader("content-disposition", "attachment; filename=""" & Session("OutputFileName") & Session("OutputFileExtension") & """")

            Select Case Session("OutputFormat")
                ' These formats are sent as raw bytes, reading the whole file in one call; every
                ' other format is read as text and written through Response.Write.
                Case "ZIP", "Excel", "ExcelNoTotal", "PDF"
                    FileStream = System.IO.File.OpenRead(Session("DownloadFileName"))

                    FileBinaryReader = New System.IO.BinaryReader(FileStream)

                    Response.BinaryWrite(FileBinaryReader.ReadBytes(FileStream.Length))

                    FileBinaryReader.Close()

                    FileStream.Close()

                Case Else
                    FileReader = System.IO.File.OpenText(Session("DownloadFileName"))
                    Response.Write(FileReader.ReadToEnd())
                    FileReader.Close()
            End Select

            ' Deleting the file and clearing the session keys lets each stored file be downloaded
            ' only once; if the delete throws, the error is swallowed and the keys stay set.
            Try
                System.IO.File.Delete(Session("DownloadFileName"))

                Session("DownloadFileName") = ""
                Session("OutputFormat") = ""
                Session("OutputFileName") = ""
                Session("OutputFileExtension") = ""
            Catch
            End Try

            Exit Sub
        End If

        ' This is reached when no file path is stored, including after an earlier download has
        ' already cleared it.
        Response.Write("<BR><B>Error:</B> There is no file to download.")
    End Sub

End Class
