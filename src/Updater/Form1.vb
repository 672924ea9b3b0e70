Imports System
Imports System.IO
Imports System.Net
Imports System.Globalization
Imports ICSharpCode.SharpZipLib
Imports Resources

Namespace Updater
''' <summary>
''' Form1 decides at load time whether to relaunch the existing updater executable, or to download
''' and unpack a fresh package first; every path ends the process with End, usually after starting
''' the updater.
''' </summary>
Public Class Form1
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' This is an absolute path under the startup folder; the code checks it, deletes it before
    ''' extraction and starts it with updatestartargs.
    ''' </summary>
    Dim update_filename As String = Path.Combine(Application.StartupPath, "updater.exe")
    ''' <summary>
    ''' This is a relative name, as is tempfilenamev, so downloads, reads and deletes of these files
    ''' resolve against the current working directory, not the startup folder.
    ''' </summary>
    Dim updatepackage_filename As String = "updater.zip"
    Dim tempfilenamev As String = "tmp"

    Dim updatepackage_url As String = "http://" + updatepackage_filename
    Dim update_url As String = "http://" + tempfilenamev

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this single client, which is used only
    ''' for the asynchronous package download.
    ''' </summary>
    Dim WithEvents wcZip As New System.Net.WebClient
    Dim updatestartargs As String = " 0"

    ''' <summary>
    ''' This state persists between progress events so each event can measure the bytes and time
    ''' since the previous one.
    ''' </summary>
    Dim clocknow As New Stopwatch()
    Dim lastbytesreceived As Integer = 0

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' All four probes run before any decision, each as a blocking request, so the form may
            ' take a while to load when hosts are slow.
            Dim internetOK As Boolean = InternetControl()
            Dim updatepackageok As Boolean = versiyon_kontrol(updatepackage_url)
            Dim versionfileok As Boolean = versiyon_kontrol(update_url)
            Dim updaterexistsnow As Boolean = File.Exists(update_filename)

            ' This is the normal path: the updater exists locally and the version file is
            ' reachable, so the remote version is compared with the local one.
            If internetOK = True And updaterexistsnow = True And versionfileok = True Then

                Dim updateclient As New WebClient

                updateclient.DownloadFile(update_url, tempfilenamev)

                Dim sr As New StreamReader(tempfilenamev)
                ' Only the first line is used; it must contain at least one dot or Split(".")(1)
                ' throws, which lands in the Catch fallback.
                Dim version As String = sr.ReadLine
                sr.Close()

                If File.Exists(tempfilenamev) Then
                    File.Delete(tempfilenamev)
                End If

                Dim VersionInfo As FileVersionInfo
                VersionInfo = FileVersionInfo.GetVersionInfo(update_filename)

                ' The first two dot-separated parts are compared with the local file version. For
                ' example, a remote "2.4" against a local 2.3.x gives a minor mismatch and a
                ' download, while "2.3" against 2.3.x launches the existing updater.
                If (version.Split(".")(0) <> VersionInfo.FileMajorPart) Or (version.Split(".")(1) <> VersionInfo.FileMinorPart) Then

                    If (updatepackageok = True) Then

                        Label1.Text = "Güncelleme indiriliyor."
                        ProgressBar1.Visible = True
                        ' The download is asynchronous and Load returns here;
                        ' wcZip_DownloadFileCompleted finishes the work and ends the app.
                        wcZip.DownloadFileAsync(New Uri(updatepackage_url), updatepackage_filename)
                    Else
                        Process.Start(update_filename, updatestartargs)
                        End
                    End If

                Else

                    Process.Start(update_filename, updatestartargs)
                    End
                End If


            ElseIf internetOK = True And updaterexistsnow = False And updatepackageok = True Then


                ' The updater is missing but the package is reachable, so it is downloaded without
                ' any version check.
                Label1.Text = "Güncelleme indiriliyor."
                ProgressBar1.Visible = True
                wcZip.DownloadFileAsync(New Uri(updatepackage_url), updatepackage_filename)

            ElseIf (internetOK = False And updaterexistsnow = False) Or (updaterexistsnow = False And updatepackageok = False) Then
                MsgBox("İnternet bağlantısını kontrol ediniz ve programı yeniden başlatınız.", vbInformation)
                End
            Else
                ' This is reached, for example, when there is no connection but the updater
                ' exists, or when the updater exists but the version file is unreachable.
                Process.Start(update_filename, updatestartargs)
                End
            End If

        Catch ex As Exception
            ' Any failure while probing or comparing falls back to starting whatever updater is
            ' already present.
            If (File.Exists(update_filename)) Then
                Process.Start(update_filename, updatestartargs)
            End If
            End
        End Try
    End Sub

    Private Sub wcZip_DownloadProgressChanged(ByVal sender As Object, _
    ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles wcZip.DownloadProgressChanged


        clocknow.Stop()
        ' The speed is the bytes since the last event, scaled to KB per second. For example, 51200
        ' bytes in 500 ms gives 51200/1024*1000/500 = 100. The divisor falls back to 1 when no
        ' time has elapsed, as on the first event, because the stopwatch has not yet been started
        ' then.
        Dim downloadspeed As Decimal = ((e.BytesReceived - lastbytesreceived) / 1024 * 1000) / IIf(clocknow.ElapsedMilliseconds > 0, clocknow.ElapsedMilliseconds, 1)
        lastbytesreceived = e.BytesReceived
        clocknow.Reset()
        clocknow.Start()

        ProgressBar1.Value = e.ProgressPercentage

        ' CInt rounds the KB values before formatting, so the fractional digits shown are always
        ' zero.
        Label1.Text = CInt(e.BytesReceived / 1024).ToString("0.00 KB") & " / " & CInt(e.TotalBytesToReceive / 1024).ToString("0.00 KB") & " [" & e.ProgressPercentage.ToString() & "%] " & downloadspeed.ToString("æ00.00 KB/s")
    End Sub

    Private Sub wcZip_DownloadFileCompleted(ByVal sender As Object, _
    ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles wcZip.DownloadFileCompleted
        Try
            ' Rethrowing the download error sends it through the same message box and Finally path
            ' as an extraction failure.
            If e.Error IsNot Nothing Then Throw e.Error
            Label1.Text = "Kuruluyor."

            If File.Exists(update_filename) Then
                ' The old updater is removed first, so if extraction fails, no updater exists and
                ' the Finally block starts nothing.
                File.Delete(update_filename)
            End If

            Dim sonuc As String = DosyaUnziple(updatepackage_filename, Application.StartupPath)
            ' DosyaUnziple reports failure as a returned message rather than an exception, so
            ' anything other than its exact success text is turned into an exception here.
            If sonuc <> "Unpacked OK..." Then Throw New Exception(sonuc)

            If File.Exists(updatepackage_filename) Then
                File.Delete(updatepackage_filename)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation)
        Finally
            ' This runs on success and failure alike: it starts the updater if extraction produced
            ' one, and the application always ends.
            If File.Exists(update_filename) Then
                Process.Start(update_filename, updatestartargs)
            End If
            End
        End Try
    End Sub

    ''' <summary>
    ''' The function streams entries one by one from the archive into ExtractDir and returns either
    ''' the success text or the exception's message; it never throws to the caller.
    ''' </summary>
    Public Function DosyaUnziple(ByVal zipFilename As String, ByVal ExtractDir As String) As String
        Dim ds As FileStream = Nothing
        Dim zipinputstream As Zip.ZipInputStream = Nothing
        Try
            Dim zipentry As Zip.ZipEntry
            zipinputstream = New Zip.ZipInputStream(New FileStream(zipFilename, FileMode.Open, FileAccess.Read))
            zipentry = zipinputstream.GetNextEntry()
            Directory.CreateDirectory(ExtractDir)

            While Not zipentry Is Nothing
                ' ResolveEntryPath returns Nothing for any entry whose normalized path falls
                ' outside ExtractDir.
                Dim targetPath As String = ResolveEntryPath(ExtractDir, zipentry.Name)
                If targetPath Is Nothing Then
                    ' Entry resolves outside the extraction folder; skip it.
                ElseIf zipentry.IsDirectory = True Then
                    Directory.CreateDirectory(targetPath)
                Else
                    Dim targetDir As String = System.IO.Path.GetDirectoryName(targetPath)
                    If Directory.Exists(targetDir) = False Then
                        Directory.CreateDirectory(targetDir)
                    End If

                    ' ds holds only the current entry's stream; the Finally block closes whichever
                    ' one was last open.
                    ds = New FileStream(targetPath, FileMode.Create, FileAccess.Write)
                    ' The array has 4097 elements, but reads request at most 4096 bytes.
                    Dim data(4096) As Byte
                    Dim size As Integer
                    size = zipinputstream.Read(data, 0, 4096)
                    ' Read returns 0 at the end of the current entry, not the whole archive, so
                    ' the loop writes one entry per pass.
                    Do While (size > 0)
                        ds.Write(data, 0, size)
                        size = zipinputstream.Read(data, 0, 4096)
                    Loop
                    ds.Close()
                End If

                zipentry = zipinputstream.GetNextEntry()
            End While

            Return "Unpacked OK..."
        Catch ex As Exception

            Return ex.Message
        Finally
            If Not zipinputstream Is Nothing Then
                zipinputstream.Close()
            End If


            If (ds Is Nothing) = False Then
                ds.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' The function normalizes both paths and accepts the target only if it starts with the root
    ''' plus a trailing separator. With base C:\App, the entry "..\x.dll" resolves to C:\x.dll and
    ''' is rejected, and the separator also rejects a sibling such as C:\AppOther.
    ''' </summary>
    Private Function ResolveEntryPath(ByVal baseDir As String, ByVal entryName As String) As String
        Dim root As String = System.IO.Path.GetFullPath(baseDir & "\")
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            root &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim target As String = System.IO.Path.GetFullPath(baseDir & "\" & entryName)
        ' The prefix check ignores case, matching Windows path comparison.
        If target.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Return target
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The function returns True if any response arrives from a fixed public host; any exception,
    ''' including an HTTP error status, gives False.
    ''' </summary>
    Private Function InternetControl() As Boolean
        Dim uri As Uri = New Uri("http://www.microsoft.com")
        Dim request As WebRequest = WebRequest.Create(uri)
        Try
            Dim response As WebResponse = request.GetResponse
            response.Close()
            request = Nothing
            Return (True)
        Catch ex As Exception
            request = Nothing
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Despite the name, this checks only reachability: GetResponse throws on failures and error
    ''' statuses, giving False, and the body is never read.
    ''' </summary>
    Private Function versiyon_kontrol(ByVal url As String) As Boolean
        Try
            Dim request As HttpWebRequest

            request = WebRequest.Create(url)

            Dim response As HttpWebResponse

            response = request.GetResponse()

            response.Close()

            Return True

        Catch
            Return False
        End Try
    End Function

End Class
End Namespace

Namespace Resources
''' <summary>
''' ImageResources lazily creates one ResourceManager for the "Updater.update" resources and serves
''' an image from it under an optional culture override.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
Friend Module ImageResources
    Private resourceMan As Global.System.Resources.ResourceManager
    Private resourceCulture As Global.System.Globalization.CultureInfo
    ''' <summary>
    '''   Returns the cached ResourceManager instance used by this class.
    ''' </summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property Manager() As Global.System.Resources.ResourceManager
        Get
            ' The manager is created on first access and cached; there is no locking.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Updater.update", GetType(ImageResources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetImage() As System.Drawing.Bitmap
        ' If "u" is absent, GetObject returns Nothing and so does this function; a Nothing culture
        ' means the current UI culture is used.
        Dim obj As Object = Manager.GetObject("u", resourceCulture)
        Return CType(obj, System.Drawing.Bitmap)
    End Function
End Module
End Namespace
