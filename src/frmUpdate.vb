Option Strict On
Option Explicit On

Imports System.Net
Imports System.IO

Public Class frmUpdate
    ''' <summary>
    ''' Downloads one file over FTP in binary mode, from ServidorUri joined to strOrigen with a
    ''' slash, into destino. Returns True when the copy completes and False when any exception is
    ''' thrown along the way.
    ''' </summary>
    Public Function DescargarFichero(ByVal ServidorUri As String, ByVal strFTPUser As String, ByVal strFTPPass As String, ByVal strOrigen As String, ByVal destino As String) As Boolean
        DescargarFichero = True
        ' Tracks whether destino has been created, so a failure after that point deletes the
        ' partial file. A failure before it leaves any earlier file at destino untouched.
        Dim ficheroCreado As Boolean = False
        Try
            Dim ftpRequest As FtpWebRequest = DirectCast(FtpWebRequest.Create(ServidorUri & "/" & strOrigen), FtpWebRequest)
            'Credentials
            
            ftpRequest.KeepAlive = False
            ftpRequest.UseBinary = True
            ftpRequest.Credentials = New NetworkCredential(strFTPUser, strFTPPass)
            ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
            Using ftpResponse As FtpWebResponse = DirectCast(ftpRequest.GetResponse, FtpWebResponse)
                Using stream As Stream = ftpResponse.GetResponseStream()
                    ' FileMode.Create truncates destino if it already exists, so a successful
                    ' download always replaces the earlier copy.
                    Using fs As New FileStream(destino, FileMode.Create)
                        ficheroCreado = True
                        ' Copies in 2048-byte chunks. Read returns 0 only at end of stream, and
                        ' writing that last zero-length chunk adds nothing to the file.
                        Dim buffer(2047) As Byte
                        Dim read As Integer = 0
                        Do
                            read = stream.Read(buffer, 0, buffer.Length)
                            fs.Write(buffer, 0, read)
                        Loop Until (read = 0)
                        stream.Close()
                        fs.Flush()
                        fs.Close()
                    End Using
                    stream.Close()
                End Using
                ftpResponse.Close()
            End Using
            DescargarFichero = True
        Catch ex As Exception
            DescargarFichero = False
            ' Only a file this call created is removed, so the caller can tell success from
            ' failure by checking whether destino exists.
            If ficheroCreado Then File.Delete(destino)
        End Try
        Return DescargarFichero
    End Function

    ''' <summary>
    ''' On first display, ensures the updates folder exists and downloads four files into it. It
    ''' then installs each file that arrived, each according to its own rule, and ends the
    ''' application.
    ''' </summary>
    Private Sub frmUpdate_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Refresh and DoEvents paint the form before the blocking downloads start.
        Me.Refresh()
        Application.DoEvents()
        If Not My.Computer.FileSystem.DirectoryExists("C:\quamenex\colombo\updates") Then
            My.Computer.FileSystem.CreateDirectory("C:\quamenex\colombo\updates")
        End If
        'Prueba ftp
        DescargarFichero(My.Settings.ServidorFTP, "<FTP_USER>", "<FTP_PASSWORD>", "10032015\colombo.exe", "C:\quamenex\colombo\updates\colombo.exe")
        DescargarFichero(My.Settings.ServidorFTP, "<FTP_USER>", "<FTP_PASSWORD>", "10032015\bricon.mdb", "C:\quamenex\colombo\updates\bricon.mdb")
        DescargarFichero(My.Settings.ServidorFTP, "<FTP_USER>", "<FTP_PASSWORD>", "10032015\colomboterminal.mdb", "C:\quamenex\colombo\updates\colomboterminal.mdb")
        DescargarFichero(My.Settings.ServidorFTP, "<FTP_USER>", "<FTP_PASSWORD>", "10032015\benzing_com.dll", "C:\quamenex\colombo\updates\benzing_com.dll")
        If My.Computer.FileSystem.FileExists("C:\quamenex\colombo\updates\colombo.exe") Then
            ' The current executable is kept under a 14-digit yyyyMMddHHmmss prefix ahead of
            ' _colombo.old, and the new one then takes its place.
            My.Computer.FileSystem.RenameFile("C:\quamenex\colombo\colombo.exe", Format(Now, "yyyyMMddHHmmss") & "_colombo.old")
            My.Computer.FileSystem.MoveFile("C:\quamenex\colombo\updates\colombo.exe", "C:\quamenex\colombo\colombo.exe")
        End If
        If My.Computer.FileSystem.FileExists("C:\quamenex\colombo\updates\bricon.mdb") Then
            ' bricon.mdb is installed only when no copy exists yet; otherwise the downloaded file
            ' stays in the updates folder.
            If Not My.Computer.FileSystem.FileExists("C:\quamenex\colombo\bricon.mdb") Then
                My.Computer.FileSystem.MoveFile("C:\quamenex\colombo\updates\bricon.mdb", "C:\quamenex\colombo\bricon.mdb")
            End If
        End If
        If My.Computer.FileSystem.FileExists("C:\quamenex\colombo\updates\colomboterminal.mdb") Then
            ' An existing colomboterminal.mdb is kept under a timestamped .old name before the new
            ' copy replaces it.
            If My.Computer.FileSystem.FileExists("C:\quamenex\colombo\colomboterminal.mdb") Then
                My.Computer.FileSystem.RenameFile("C:\quamenex\colombo\colomboterminal.mdb", Format(Now, "yyyyMMddHHmmss") & "_colomboterminal.old")
            End If
            My.Computer.FileSystem.MoveFile("C:\quamenex\colombo\updates\colomboterminal.mdb", "C:\quamenex\colombo\colomboterminal.mdb")
        End If
        If My.Computer.FileSystem.FileExists("C:\quamenex\colombo\updates\benzing_com.dll") Then
            ' The True argument overwrites any existing dll, and the End statement that follows
            ' terminates the whole application.
            My.Computer.FileSystem.MoveFile("C:\quamenex\colombo\updates\benzing_com.dll", "C:\quamenex\colombo\benzing_com.dll", True)
        End If
        End
    End Sub
End Class
