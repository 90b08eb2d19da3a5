''' <summary>
''' These tests run the update window and the compiled updater against a real FTP server started by
''' the tests. Each test makes one random temporary folder for the served files and another for the
''' installation. It then starts pyftpdlib on a free loopback port. Some tests call DescargarFichero
''' directly; others launch a copy of the program under mono, with its config pointing at that
''' server. Served files contain "nuevo &lt;name&gt;" inside the 10032015 subfolder and installed
''' files contain "antiguo &lt;name&gt;", so each assertion can tell from the content alone which
''' version ended up where.
''' </summary>
Public Class ActualizacionTests
    Private Const Usuario As String = "<FTP_USER>"
    Private Const Clave As String = "<FTP_PASSWORD>"

    ' El servidor de actualizaciones: pyftpdlib de Debian en 127.0.0.1, con el usuario y la clave del programa.
    Private Class Servidor
        Implements IDisposable
        Public ReadOnly Uri As String
        Private ReadOnly proceso As Process

        Public Sub New(carpeta As String)
            Dim libre As New TcpListener(IPAddress.Loopback, 0)
            libre.Start()
            Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
            libre.Stop()
            Uri = "ftp://127.0.0.1:" & puerto
            ' The -d option makes carpeta the root seen by clients, and the -u and -P options
            ' require the same credentials the tests pass. Standard error is drained
            ' asynchronously so that server logging cannot fill the pipe and stall the server.
            proceso = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {puerto} -d ""{carpeta}"" -u ""{Usuario}"" -P ""{Clave}""") With {.UseShellExecute = False, .RedirectStandardError = True})
            proceso.BeginErrorReadLine()
            ' Process.Start returns before the server listens, so this polls with a TCP connect up
            ' to 100 times, 100 ms apart, and leaves the loop at the first connection that
            ' succeeds.
            For intento = 1 To 100
                Try
                    Using New TcpClient("127.0.0.1", puerto)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            proceso.Kill()
            proceso.Dispose()
        End Sub
    End Class

    Private Shared Function CarpetaNueva() As String
        ' Because the folder name is random, each call yields a new empty folder and no test sees
        ' another test's files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' Sin MONO_IOMAP cada ruta de Windows del programa es un nombre de fichero en su carpeta de trabajo.
    Private Shared Function Ruta(instalacion As String, fichero As String) As String
        ' The backslash is not a separator here, so Ruta(x, "updates\bricon.mdb") names one file
        ' inside x, not a subfolder.
        Return Path.Combine(instalacion, "C:\quamenex\colombo\" & fichero)
    End Function

    Private Shared Function Servir(ParamArray ficheros As String()) As String
        Dim carpeta = CarpetaNueva()
        Directory.CreateDirectory(Path.Combine(carpeta, "10032015"))
        For Each fichero In ficheros
            File.WriteAllText(Path.Combine(carpeta, "10032015", fichero), "nuevo " & fichero)
        Next
        Return carpeta
    End Function

    Private Shared Function Instalar(ParamArray ficheros As String()) As String
        Dim instalacion = CarpetaNueva()
        For Each fichero In ficheros
            File.WriteAllText(Ruta(instalacion, fichero), "antiguo " & fichero)
        Next
        Return instalacion
    End Function

    ' Arranca el programa compilado como un usuario, con su configuración apuntando al servidor, y espera a que termine solo.
    Private Shared Sub Actualizar(instalacion As String, servidor As Servidor)
        ' The assembly is copied into a fresh folder so the rewritten .config sits beside the copy
        ' and the original config stays untouched.
        Dim programa = GetType(frmUpdate).Assembly.Location
        Dim copia = Path.Combine(CarpetaNueva(), Path.GetFileName(programa))
        File.Copy(programa, copia)
        File.WriteAllText(copia & ".config", Regex.Replace(File.ReadAllText(programa & ".config"), "<value>.*</value>", "<value>" & servidor.Uri & "</value>"))
        ' The working directory is the installation, which is why the program's Windows paths
        ' resolve to the names Ruta builds.
        Using proceso = Process.Start(New ProcessStartInfo("mono", $"""{copia}""") With {.WorkingDirectory = instalacion, .UseShellExecute = False})
            Dim termino = proceso.WaitForExit(60000)
            ' The program is killed before the assertion so that a hung run does not outlive the
            ' failed test.
            If Not termino Then proceso.Kill()
            Assert.True(termino)
        End Using
    End Sub

    Private Shared Function Antiguo(instalacion As String, fichero As String) As String()
        ' The pattern matches any name ending in "_<fichero>.old"; passing "colombo" finds the
        ' backup of colombo.exe.
        Return Directory.GetFiles(instalacion, "*_" & fichero & ".old")
    End Function

    <Fact>
    Public Sub LaVentanaPideEsperar()
        Using ventana As New frmUpdate()
            Assert.Equal("Actualizando Colombo", ventana.Text)
            Assert.Equal("Espere Por favor....", ventana.Controls(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DescargarFicheroSoloEscribeLoQueElServidorEntrega()
        Dim servida = Servir("colombo.exe")
        Dim destino = Path.Combine(CarpetaNueva(), "colombo.exe")
        Using servidor As New Servidor(servida), ventana As New frmUpdate()
            Assert.True(ventana.DescargarFichero(servidor.Uri, Usuario, Clave, "10032015\colombo.exe", destino))
            Assert.Equal(File.ReadAllBytes(Path.Combine(servida, "10032015", "colombo.exe")), File.ReadAllBytes(destino))
            ' The file is deleted first, so the check after the two failures proves that neither
            ' of them created the destination.
            File.Delete(destino)
            Assert.False(ventana.DescargarFichero(servidor.Uri, Usuario, "otra", "10032015\colombo.exe", destino))
            Assert.False(ventana.DescargarFichero(servidor.Uri, Usuario, Clave, "10032015\bricon.mdb", destino))
            Assert.False(File.Exists(destino))
            ' pyftpdlib abre la transferencia de una FIFO y la corta con un 426: el fichero a medias no queda.
            Dim cortada = Path.Combine(servida, "10032015", "colomboterminal.mdb")
            ' The named pipe is opened read-write, which does not wait for another end and keeps
            ' it open during the download, so the transfer starts and is then cut.
            Process.Start("mkfifo", $"""{cortada}""").WaitForExit()
            Using New FileStream(cortada, FileMode.Open, FileAccess.ReadWrite)
                Assert.False(ventana.DescargarFichero(servidor.Uri, Usuario, Clave, "10032015\colomboterminal.mdb", destino))
            End Using
            Assert.False(File.Exists(destino))
        End Using
    End Sub

    <Fact>
    Public Sub ActualizarCambiaProgramaYTerminalYGuardaLosDatosDelUsuario()
        Dim instalacion = Instalar("colombo.exe", "bricon.mdb", "colomboterminal.mdb", "benzing_com.dll")
        Using servidor As New Servidor(Servir("colombo.exe", "bricon.mdb", "colomboterminal.mdb", "benzing_com.dll"))
            Actualizar(instalacion, servidor)
        End Using
        Assert.Equal("nuevo colombo.exe", File.ReadAllText(Ruta(instalacion, "colombo.exe")))
        ' The program must be replaced and exactly one backup kept, named with a 14-digit prefix
        ' and holding the old content.
        Dim programaAntiguo = Antiguo(instalacion, "colombo").Single()
        Assert.Matches("^\d{14}_colombo\.old$", Path.GetFileName(programaAntiguo))
        Assert.Equal("antiguo colombo.exe", File.ReadAllText(programaAntiguo))
        ' An existing bricon.mdb is kept, and the new copy goes to updates\bricon.mdb, while
        ' colomboterminal.mdb is replaced and backed up.
        Assert.Equal("antiguo bricon.mdb", File.ReadAllText(Ruta(instalacion, "bricon.mdb")))
        Assert.Equal("nuevo bricon.mdb", File.ReadAllText(Ruta(instalacion, "updates\bricon.mdb")))
        Assert.Equal("nuevo colomboterminal.mdb", File.ReadAllText(Ruta(instalacion, "colomboterminal.mdb")))
        Assert.Equal("antiguo colomboterminal.mdb", File.ReadAllText(Antiguo(instalacion, "colomboterminal").Single()))
        Assert.Equal("nuevo benzing_com.dll", File.ReadAllText(Ruta(instalacion, "benzing_com.dll")))
    End Sub

    <Fact>
    Public Sub ActualizarPoneLasBasesQueFaltanYDejaLoQueNoSeDescargo()
        ' Databases that were never installed are placed directly with no backup, and
        ' benzing_com.dll, which is not served, keeps its installed content.
        Dim instalacion = Instalar("colombo.exe", "benzing_com.dll")
        Using servidor As New Servidor(Servir("colombo.exe", "bricon.mdb", "colomboterminal.mdb"))
            Actualizar(instalacion, servidor)
        End Using
        Assert.Equal("nuevo bricon.mdb", File.ReadAllText(Ruta(instalacion, "bricon.mdb")))
        Assert.Equal("nuevo colomboterminal.mdb", File.ReadAllText(Ruta(instalacion, "colomboterminal.mdb")))
        Assert.Empty(Antiguo(instalacion, "colomboterminal"))
        Assert.Equal("antiguo benzing_com.dll", File.ReadAllText(Ruta(instalacion, "benzing_com.dll")))
    End Sub
End Class
