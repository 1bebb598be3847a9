' Lists a mailbox's IMAP folders through cl_MailIMAP, and moves an archived mail file into another
' folder under the mailbox archive. The move copies the .eml into the folder named by
' GetFolderCaption. Only after that does it rewrite ArchivPfad and delete the source.
Imports TelviMex.Core
Imports System.IO
Imports System.Data.SqlClient

Public Class clOrdnerVerwaltung
    Public Function GetFolders(Postfach As cl_Mail_Postfach) As String
        Dim mail As New cl_MailIMAP
        Return mail.GetFolders(Postfach)
    End Function

    Public Sub MoveMailToFolder(Postfach As cl_Mail_Postfach, MailID As Integer, FolderID As Integer)
        Try
            Dim zielordner As String = Path.Combine(Postfach.MailArchiv, Postfach.GetFolderCaption(FolderID))
            Dim dt As DataTable = db.Ticket.SQLausführen($"Select ArchivPfad from Emails where ID={MailID}")
            If dt.Rows.Count > 0 Then
                Dim currentpath As String = SYRINEXConvert.ToStr(dt.Rows(0)(0))
                ' Returns quietly when the row has no path or its file is gone. Errors in this
                ' method are only logged.
                If currentpath = "" Then Exit Sub
                If File.Exists(currentpath) = False Then Exit Sub

                If Directory.Exists(zielordner) = False Then
                    Directory.CreateDirectory(zielordner)
                End If

                Dim dateiname As String = Path.GetFileName(currentpath)
                zielordner = Path.Combine(zielordner, dateiname)
                ' An existing file with the same name in the target folder stops the move, so
                ' nothing is overwritten.
                If File.Exists(zielordner) Then Exit Sub
                File.Copy(currentpath, zielordner)
                ' ArchivPfad is updated and then the source deleted only after the copy is found at
                ' the target. Otherwise the row keeps pointing at the original file.
                If File.Exists(zielordner) Then
                    ' The path is doubled the same way as in clMailsSenden, so the stored form
                    ' matches the other ArchivPfad lookups.
                    If db.Ticket.art = "my" Then
                        zielordner = zielordner.Replace("\", "\\")
                    End If
                    db.Ticket.SQLausführen($"Update Emails set ArchivPfad=@ArchivPfad where ID={MailID}", {New SqlClient.SqlParameter With {.ParameterName = "@ArchivPfad", .Value = zielordner}})
                    File.Delete(currentpath)
                End If
            End If
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
    End Sub

End Class
