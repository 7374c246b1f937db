' Shows the master page's header and footer include files in iframes only when each file's MD5
' matches the configured value, sets the standard header and footer images as inline GIF data, and
' then checks the secured copies of the custom include files. GetStdHdrFtrImgs drives the page
' work: for the header and then the footer it calls GetMotdAsync, which packs the controls and
' settings into a MotdData and awaits tskReadMotdFileAsyncCT under a token linked to the request
' timeout. That task hashes the file text and either hides the default panel and shows the iframe,
' or leaves the panel showing. CheckCIFsAsync then runs once at a time across requests, guarded by
' a shared Interlocked flag. It passes ten footer and ten header entries through CheckCIFAsync,
' which renames stray copies and uses tskCheckFileAsyncCT to rename copies whose hash does not
' match.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Assorted global application services and properties
''' </summary>
Partial Public Class Gbl

    ''' <summary>
    ''' Loads the MasterPage header and footer include files into their iframes,
    ''' sets the standard header and footer images and checks the custom include files
    ''' </summary>
    ''' <param name="mp">MasterPage holding the header and footer controls</param>
    ''' <param name="srv">Server utility used to map virtual paths</param>
    ''' <param name="req">Current HTTP request</param>
    Public Shared Async Function GetStdHdrFtrImgs(ByVal mp As MasterPage,
                                                  ByVal srv As HttpServerUtility,
                                                  ByVal req As HttpRequest) As Task
        ' The header panel is passed to GetMotdAsync, which hides it when the header iframe is
        ' shown, so its Visible value afterwards decides whether the standard header image is set.
        Dim tmphdr As Panel

        Dim tmphdrif As HtmlIframe
        Dim tmpftrif As HtmlIframe
        Dim tmphdrimg As HtmlImage
        Dim tmpftrimg As HtmlImage
        Dim mpfile As String
        Dim wasFile As String

        tmphdr = DirectCast(mp.FindControl("pnlMPHdr"), Panel)
        tmphdrif = DirectCast(mp.FindControl("ifrmhdr"), HtmlIframe)
        tmpftrif = DirectCast(mp.FindControl("ifrmftr"), HtmlIframe)
        '
        If Not String.IsNullOrWhiteSpace(AppConfig.MPHdrMd5) Then
            mpfile = SSPR_MP_Header
            wasFile = AppConfig.MPHdr
            ' Keeps the secured name but takes the extension of the configured file; for example a
            ' secured name a.png with MPHdr set to b.htm gives a.htm.
            If Not String.IsNullOrWhiteSpace(wasFile) Then mpfile = Path.ChangeExtension(mpfile, Path.GetExtension(wasFile))
            ' mpfile is used twice: mapped from the application root as the physical file to hash,
            ' and as the iframe source if the hash matches.
            Await Gbl.GetMotdAsync(srv.MapPath("~/" & mpfile), tmphdr, AppConfig.MPHdrMd5, AppConfig.MPHdrHeight, AppConfig.MPHdrScroll, tmphdrif, mpfile, req)
        End If
        '
        If tmphdr.Visible Then
            tmphdrimg = DirectCast(mp.FindControl("MPHdrImg"), HtmlImage)
            tmphdrimg.Src = "data:image/gif;base64," & My.Resources.Gbl018s
        End If
        '
        If Not String.IsNullOrWhiteSpace(AppConfig.MPFtrMd5) Then
            mpfile = SSPR_MP_Footer
            wasFile = AppConfig.MPFtr
            If Not String.IsNullOrWhiteSpace(wasFile) Then mpfile = Path.ChangeExtension(mpfile, Path.GetExtension(wasFile))
            ' The footer has no default panel, so Nothing is passed, and tskReadMotdFileAsyncCT
            ' skips every panel change for it.
            Await Gbl.GetMotdAsync(srv.MapPath("~/" & mpfile), Nothing, AppConfig.MPFtrMd5, AppConfig.MPFtrHeight, AppConfig.MPFtrScroll, tmpftrif, mpfile, req)
        End If
        ' Unlike the header image, the footer image is set whatever the footer check decided.
        tmpftrimg = DirectCast(mp.FindControl("MPFtrImg"), HtmlImage)
        tmpftrimg.Src = "data:image/gif;base64," & My.Resources.Gbl019s
        '
        Await Gbl.CheckCIFsAsync(srv, ReqTimedOutToken(req))

    End Function

    ''' <summary>
    ''' The request's TimedOutToken, or CancellationToken.None where the host has none: Mono's HttpRequest.TimedOutToken
    ''' throws NotImplementedException (and its HttpResponse has no ClientDisconnectedToken, so callers pass
    ''' CancellationToken.None in its place).
    ''' </summary>
    Public Shared Function ReqTimedOutToken(req As HttpRequest) As CancellationToken
        ' Only NotImplementedException is turned into CancellationToken.None; any other exception
        ' from the property reaches the caller.
        Try
            Return req.TimedOutToken
        Catch ex As NotImplementedException
            Return CancellationToken.None
        End Try
    End Function

    ''' <summary>
    ''' Checks all custom header and footer include files, once at a time across requests
    ''' </summary>
    Public Shared Async Function CheckCIFsAsync(ByVal srv As HttpServerUtility,
                                                ByVal ct As CancellationToken) As Task
        Dim myName As String = TraceHelper.GetMemberName("CheckCIFsAsync")
        Dim cif As MPImgInfo

        ' Exchange stores 1 and returns the old value, so only the caller that sees 0 owns the
        ' check; a concurrent caller sees 1 and skips instead of waiting.
        If 0 = Interlocked.Exchange(CIFsLockTaken, 1) Then
            Log4.Debug(myName & " acquired the lock")
            ' The shared stopwatch is restarted and read only while the flag is held, so one check
            ' times it at a time.
            SsprStopWatch.Restart()
            Try
                ' Ten entries from each array are checked, footer before header for each index;
                ' CheckCIFAsync catches its own errors, so an exception that escapes to here ends
                ' the loop for the remaining indices.
                For idx As Integer = 0 To 9
                    cif = SSPR_MPFtrs(idx)
                    Await CheckCIFAsync(cif, srv, ct)
                    cif = SSPR_MPHdrs(idx)
                    Await CheckCIFAsync(cif, srv, ct)
                Next
            Catch ex As Exception
                Log4.Warn(myName & ": critical-section exception", ex)
            Finally
                ' Released in Finally so an exception cannot leave the flag at 1, which would stop
                ' every later check; released last, once the stopwatch is read.
                SsprStopWatch.Stop()
                Log4.Debug(myName & " exiting lock, took=" & SsprStopWatch.Elapsed.ToString)
                Interlocked.Exchange(CIFsLockTaken, 0)
            End Try
        Else
            Log4.Debug(myName & " was already busy")
        End If
    End Function

    ''' <summary>
    ''' Validates the secured copies of one custom include file, renaming extraneous ones
    ''' </summary>
    Private Shared Async Function CheckCIFAsync(ByVal cif As MPImgInfo,
                                                ByVal srv As HttpServerUtility,
                                                ByVal ct As CancellationToken) As Task
        Dim myName As String = TraceHelper.GetMemberName("CheckCIFAsync")
        Dim cifData As MotdData

        Log4.Debug(myName & ": doing " & cif.SecuredFilename)
        cifData = New MotdData
        Try
            Dim customFile As String = cif.CustomFilename
            ' With no custom file name configured, ".png" is expected, so secured copies with any
            ' other extension are renamed as extraneous.
            Dim customExt As String = ".png"
            If Not String.IsNullOrWhiteSpace(customFile) Then customExt = Path.GetExtension(customFile)
            Dim customMd5 As String = cif.CustomFilenameMd5
            Dim securedFile As String = cif.SecuredFilename
            ' For example a secured name Hdr1 gives the pattern Hdr1.*, which matches Hdr1.png and
            ' Hdr1.htm alike; each match is then judged by extension.
            Dim filePattern As String = cif.SecuredFilename & ".*"
            Dim securedPath As String = srv.MapPath(cif.SecuredFilename)
            Dim securedDir As String = Path.GetDirectoryName(securedPath)
            Dim foundFiles As String() = Directory.GetFiles(securedDir, filePattern)
            If foundFiles.Length > 0 Then
                For Each foundFile As String In foundFiles
                    Dim foundExt As String = Path.GetExtension(foundFile)
                    ' Extensions are compared ignoring case; only a copy with the custom file's
                    ' extension is hashed, and every other one is renamed with the "_Extraneous-"
                    ' prefix.
                    If String.Equals(foundExt, customExt, StringComparison.OrdinalIgnoreCase) Then
                        ' A copy with the right extension but no configured MD5 cannot be
                        ' verified, so it is renamed as extraneous too.
                        If String.IsNullOrWhiteSpace(customMd5) Then
                            Log4.Warn("No Md5 for " & foundFile)
                            RenameFile(foundFile, "_Extraneous-")
                        Else
                            ' One MotdData is reused for every matching file; its fields are
                            ' overwritten each time, which works because each check is awaited
                            ' before the next starts.
                            cifData.filpath = foundFile
                            cifData.DbMd5Str = customMd5
                            Try
                                ' Linked to the request timeout so the check stops with the
                                ' request; cbCancellationToken is called with cifData when that token fires.
                                ' Both are disposed once the check is done, which unlinks them from the request.
                                Using cts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
                                    Dim ctsToken As CancellationToken = cts.Token
                                    Using ctsToken.Register(AddressOf cbCancellationToken, cifData)
                                        Log4.Debug(myName & " about to Await tskCheckFileAsyncCT")
                                        Await tskCheckFileAsyncCT(cifData, cts.Token)
                                    End Using
                                End Using
                                Dim doneMsg As String = myName & " awaited async task"
                                Log4.Debug(doneMsg)
                            Catch ex As Exception
                                ' Catches cancellation and other failures for this one file, so
                                ' the loop goes on to the next found file.
                                Log4.Warn(myName & ": Exception processing " & securedPath, ex)
                            End Try
                        End If
                    Else
                        RenameFile(foundFile, "_Extraneous-")
                    End If
                Next
            Else
                Log4.Debug("No secured file found for " & securedDir & Path.DirectorySeparatorChar & filePattern)
            End If
        Catch ex As Exception
            ' Failures outside the per-file check, such as GetFiles on a missing directory, end
            ' the work for this entry only.
            Log4.Error(myName & ": exception for " & cif.SecuredFilename, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a custom include file and renames it if its Md5 doesn't match the stored one
    ''' </summary>
    Private Shared Async Function tskCheckFileAsyncCT(ByVal data As MotdData,
                                                      ByVal ct As CancellationToken) As Task
        Dim myName As String = TraceHelper.GetMemberName("tskCheckFileAsyncCT")
        Dim fileText As String = String.Empty
        Dim rdr As StreamReader = Nothing

        ' A failed or cancelled read is logged and leaves fileText empty, which the code below
        ' treats as unreadable.
        Try
            If File.Exists(data.filpath) Then
                rdr = New StreamReader(data.filpath)
                Log4.Debug(myName & ": about to Dim tskReadToEnd")
                Dim tskReadToEnd As Task(Of String) = rdr.ReadToEndAsync()
                Log4.Debug(myName & ": could do other stuff here")
                Log4.Debug(myName & ": about to Await tskReadToEnd for " & data.filpath)
                ' WithCancellation lets the request timeout end the wait for the read.
                fileText = Await tskReadToEnd.WithCancellation(ct)
                Log4.Debug(myName & ": finished Await tskReadToEnd")
                rdr.Close()
            Else
                Log4.Warn("File not found: " & data.filpath)
            End If
        Catch ex As Exception
            Log4.Warn("Error processing " & data.filpath, ex)
        Finally
            ' Close runs only when the read succeeds, so Dispose here also releases the reader on
            ' the error and cancellation paths.
            If rdr IsNot Nothing Then
                rdr.Dispose()
                rdr = Nothing
            End If
        End Try

        Log4.Debug(myName & ": read bytes: " & fileText.Length.ToString)
        data.filtxt = fileText
        ' An empty or unreadable file is only logged here; unlike a hash mismatch, it is not
        ' renamed.
        If String.IsNullOrWhiteSpace(data.filtxt) Then
            Log4.Warn("Unable to read file: " & data.filpath & vbCrLf & "Using default text instead")
        Else
            ' The hash is taken over the decoded text and Base64-encoded before being compared
            ' with the stored value, ignoring case.
            Dim md5Bytes As Byte() = Crypto.CalculateMd5FromString(data.filtxt)
            Dim md5Str As String = Convert.ToBase64String(md5Bytes)
            If String.Equals(md5Str, data.DbMd5Str, StringComparison.OrdinalIgnoreCase) Then
                Log4.Debug(data.filpath & " is valid")
            Else
                ' A copy whose hash differs from the configured MD5 is renamed with the
                ' "_Corrupt-" prefix.
                RenameFile(data.filpath, "_Corrupt-")
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a message file and, if its Md5 matches, shows it in its iframe instead of the default panel
    ''' </summary>
    Private Shared Async Function tskReadMotdFileAsyncCT(ByVal data As MotdData,
                                                         ByVal ct As CancellationToken) As Task
        Dim myName As String = TraceHelper.GetMemberName("tskReadMotdFileAsyncCT")
        Dim fileText As String = String.Empty
        Dim rdr As StreamReader = Nothing

        ' Reads the file exactly as tskCheckFileAsyncCT does; only the handling of the result
        ' differs.
        Try
            If File.Exists(data.filpath) Then
                rdr = New StreamReader(data.filpath)
                Log4.Debug(myName & ": about to Dim tskReadToEnd")
                Dim tskReadToEnd As Task(Of String) = rdr.ReadToEndAsync()
                Log4.Debug(myName & ": could do other stuff here")
                Log4.Debug(myName & ": about to Await tskReadToEnd for " & data.filpath)
                fileText = Await tskReadToEnd.WithCancellation(ct)
                Log4.Debug(myName & ": finished Await tskReadToEnd")
                rdr.Close()
            Else
                Log4.Warn("File not found: " & data.filpath)
            End If
        Catch ex As Exception
            Log4.Warn("Error processing " & data.filpath, ex)
        Finally
            If rdr IsNot Nothing Then
                rdr.Dispose()
                rdr = Nothing
            End If
        End Try

        Log4.Debug(myName & ": read bytes: " & fileText.Length.ToString)
        data.filtxt = fileText
        If String.IsNullOrWhiteSpace(data.filtxt) Then
            Log4.Warn("Unable to read file: " & data.filpath & vbCrLf & "Using default text instead")
            ' On an empty or failed read the default panel is shown, where there is one, and the
            ' iframe is not changed.
            If data.pnl IsNot Nothing Then data.pnl.Visible = True
        Else
            Dim md5Bytes As Byte() = Crypto.CalculateMd5FromString(data.filtxt)
            Dim md5Str As String = Convert.ToBase64String(md5Bytes)
            If String.Equals(md5Str, data.DbMd5Str, StringComparison.OrdinalIgnoreCase) Then
                ' A matching hash hides the default panel so that only the iframe content appears.
                If data.pnl IsNot Nothing Then data.pnl.Visible = False
                ' A height of zero or less leaves the iframe's height attribute as the markup set
                ' it.
                If data.ifrmht > 0 Then
                    Try
                        data.ifrm.Attributes("height") = CStr(data.ifrmht)
                    Catch ex As Exception
                        Log4.Error(String.Format("Exception setting iframe height:{0}{1}", vbCrLf, ex.ToString))
                    End Try
                End If
                Try
                    data.ifrm.Attributes("scrolling") = data.ifrmscrl
                Catch ex As Exception
                    Log4.Error(String.Format("Exception setting iframe scrolling:{0}{1}", vbCrLf, ex.ToString))
                End Try
                ' The iframe is made visible and pointed at newpage only after the hash has
                ' matched.
                data.ifrm.Visible = True
                Dim newUrl As String = data.newpage
                ' On an HTTPS request the page URL is passed through MakeURLSecure together with
                ' the request URL before use.
                If data.req.IsSecureConnection Then newUrl = MakeURLSecure(data.newpage, data.req.Url)
                data.ifrm.Src = newUrl
            Else
                ' On a mismatch the panel is shown again and the iframe is left as it was; this
                ' path does not rename the file.
                Log4.Warn("Integrity check failed for: " & data.filpath & vbCrLf & "Using default text instead")
                If data.pnl IsNot Nothing Then data.pnl.Visible = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Shows a message file in an iframe when its Md5 matches, otherwise leaves the default panel
    ''' </summary>
    Public Shared Async Function GetMotdAsync(ByVal filpath As String,
                                              ByVal pnl As Panel,
                                              ByVal Md5Str As String,
                                              ByVal ifrmht As Integer,
                                              ByVal ifrmscrl As String,
                                              ByVal ifrm As HtmlIframe,
                                              ByVal newpage As String,
                                              ByVal req As HttpRequest) As Task
        Dim myName As String = TraceHelper.GetMemberName("GetMotdAsync")
        Dim motd As MotdData

        Log4.Debug(myName & " for " & filpath)
        ' With no MD5 configured the method returns before touching any control, so the panel and
        ' iframe keep their current state.
        If String.IsNullOrWhiteSpace(Md5Str) Then
            Log4.Debug(myName & " returning because no Md5Str")
            Return
        End If
        ' motd carries the controls and settings to the read task and is also the state passed to
        ' cbCancellationToken.
        motd = New MotdData
        motd.filpath = filpath
        motd.pnl = pnl
        motd.ifrm = ifrm
        motd.ifrmht = ifrmht
        motd.ifrmscrl = ifrmscrl
        motd.DbMd5Str = Md5Str
        motd.newpage = newpage
        motd.req = req
        Try
            ' Linked to the request timeout; cbCancellationToken is called with motd when it fires.
            ' Both are disposed once the file is read, which unlinks them from the request.
            Using cts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ReqTimedOutToken(req))
                Dim ctsToken As CancellationToken = cts.Token
                Using ctsToken.Register(AddressOf cbCancellationToken, motd)
                    Log4.Debug(myName & " about to Await tskReadFileAsyncCT")
                    Await tskReadMotdFileAsyncCT(motd, cts.Token)
                End Using
            End Using
            Dim doneMsg As String = myName & " awaited tskReadFileAsyncCT"
            Log4.Debug(doneMsg)
        Catch ex As Exception
            ' Exceptions from the read or from cancellation are logged, and the controls stay as
            ' the read task left them.
            Log4.Warn(myName & ": Exception processing " & filpath, ex)
        End Try
    End Function

End Class
