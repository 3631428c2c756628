Imports System
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Web.HttpUtility
Imports Microsoft.Win32
Imports Peldatia.FrDataBase

''' <summary>
''' Checks for program and dictionary updates on a background thread, then downloads the update
''' executable on another one while a form timer reports progress. StartGetInfo runs GetInfo, which
''' reads the update XML, picks the server with the fastest ping, builds UpdateDetail and raises
''' OnGetInfoFinished. StartDownload then fetches RemoteFileAddress, which GetInfo set, into
''' LocalExeUpdateFile. Both workers share thd, so CancelAll stops whichever thread started last.
''' OnGetInfoFinished, OnDownloadFinished and OnFailed are raised on the worker thread;
''' OnDownloadCount comes from the timer's Tick.
''' </summary>
Public Class WebUpdate
#Region "  Public Variables and Constants   "
    Public DicVer As String
    Public AppVer As String
    ''' <summary>
    ''' Compared against each app UpdateItem's Ver attribute.
    ''' </summary>
    Public CurrentAppVer As String = Application.ProductVersion
    ''' <summary>
    ''' Nothing here assigns this, and while it is Nothing, IsNewer counts every listed dictionary
    ''' version as newer.
    ''' </summary>
    Public CurrentDicVer As String
    Public UpdateDetail As String
    ''' <summary>
    ''' Holds the UpdateFileAddress of the server with the lowest successful ping, and stays Nothing
    ''' if no ping succeeds.
    ''' </summary>
    Public RemoteFileAddress As String
    Public TotalFileSize As Long
    ''' <summary>
    ''' Shared, so every instance writes and polls the same file.
    ''' </summary>
    Public Shared LocalExeUpdateFile As String = FrDBConstants.myUserAppDataPath + "\OnlineUpdate.exe"
#End Region
#Region "  Events   "
    ''' <summary>
    ''' Set only by CancelAll, so errors caused by the abort do not raise OnFailed.
    ''' </summary>
    Private UserCanceled As Boolean
    Event OnDownloadCount()
    Public downloadTotal, downloadFinished As Long
    Event OnGetInfoFinished(ByVal UpdateExist As Boolean)
    Event OnDownloadFinished As EventHandler
    Event OnFailed(ByVal ErrMsg As String)
#End Region
    ''' <summary>
    ''' Reused by both workers, so it refers only to the thread started last.
    ''' </summary>
    Public thd As Thread
    Private myTimer As System.Windows.Forms.Timer


    Sub StartGetInfo()
        thd = New Thread(AddressOf GetInfo)
        thd.Start()
    End Sub
    Private Sub GetInfo()
        Try
            Dim myRequest As WebRequest
            Dim myResponse As WebResponse
            Dim myStream As Stream

            myRequest = WebRequest.Create("http://www.dictionary-updates.example/update/_updateinfo.es.v10.xml")
            myResponse = myRequest.GetResponse()
            myStream = myResponse.GetResponseStream()

            Dim doc As New XmlDocument()
            doc.Load(myStream)

            Dim nodeList As XmlNodeList
            Dim xNode As XmlNode

            ' The server loop must run before the version loops, because each better server resets
            ' UpdateDetail to a header naming it, which would wipe version lines added earlier.
            nodeList = doc.SelectNodes("/Peldatia_Update/ServerLists/Server")
            Dim MyPing As New Ping()
            Dim minPingvalue As Integer = Integer.MaxValue
            For Each xNode In nodeList
                Dim ServerName As String = xNode.Attributes.GetNamedItem("ServerName").Value
                Dim ServerAddress As String = xNode.Attributes.GetNamedItem("ServerAddress").Value
                Dim UpdateFileAddress As String = xNode.Attributes.GetNamedItem("UpdateFileAddress").Value
                Dim PingValue As PingReply = MyPing.Send(ServerAddress)
                ' Only successful replies compete: with replies of 80 ms and then 40 ms, the
                ' second server wins and its header replaces the first.
                If PingValue.Status = IPStatus.Success AndAlso PingValue.RoundtripTime < minPingvalue Then
                    RemoteFileAddress = UpdateFileAddress
                    minPingvalue = CInt(PingValue.RoundtripTime)
                    UpdateDetail = FrResource.GetText("frmUpt.UpdateInfo") & ServerName & vbCrLf
                End If
            Next

            nodeList = doc.SelectNodes("/Peldatia_Update/AppUpdateLists/UpdateItem")
            For Each xNode In nodeList
                Dim ItemVer As String = xNode.Attributes.GetNamedItem("Ver").Value
                Dim ItemInfo As String = xNode.Attributes.GetNamedItem("Info").Value
                Dim ItemDate As String = xNode.Attributes.GetNamedItem("Date").Value

                ' Only newer items add text, but AppVer takes every item's version, so the last
                ' listed item counts as the latest.
                If IsNewer(ItemVer, CurrentAppVer) Then
                    UpdateDetail &= String.Format(FrResource.GetText("frmUpt.UpdateInfo1"), ItemVer, ItemDate, ItemInfo)
                End If
                AppVer = ItemVer
            Next

            nodeList = doc.SelectNodes("/Peldatia_Update/DicUpdateLists/UpdateItem")
            For Each xNode In nodeList
                Dim ItemVer As String = xNode.Attributes.GetNamedItem("Ver").Value
                Dim ItemInfo As String = xNode.Attributes.GetNamedItem("Info").Value
                Dim ItemDate As String = xNode.Attributes.GetNamedItem("Date").Value
                If IsNewer(ItemVer, CurrentDicVer) Then
                    UpdateDetail &= String.Format(FrResource.GetText("frmUpt.UpdateInfo2"), ItemVer, ItemDate, ItemInfo)
                End If
                DicVer = ItemVer
            Next
            myResponse.Close()
            ' The month of the check is recorded only after the whole document has been read.
            SystemCtrl.RegWriteData_User("Software\Francophonie\Eshelper\Update", "LastMonth", Now.Month)
            ' An update exists when the last listed app version or the last listed dictionary
            ' version is newer than the current one.
            If Not IsNewer(AppVer, CurrentAppVer) AndAlso Not IsNewer(DicVer, CurrentDicVer) Then
                RaiseEvent OnGetInfoFinished(False)
            Else
                RaiseEvent OnGetInfoFinished(True)
            End If
        Catch ex As WebException
            ' A WebException after CancelAll is dropped, and an abort during the check ends
            ' silently through the catch below.
            If Not Me.UserCanceled Then
                RaiseEvent OnFailed(FrResource.GetText("frmUpt.DownloadFail"))
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' This also catches a missing attribute, because GetNamedItem returns Nothing, and a
            ' version string that New Version cannot parse.
            RaiseEvent OnFailed(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Versions compare part by part, so 10.0 is newer than 9.0; a version not known is older
    ''' than any.
    ''' </summary>
    Private Shared Function IsNewer(ByVal ver As String, ByVal than As String) As Boolean
        ' Versions compare numerically, so "10.0" is newer than "9.0", and a ver of Nothing is
        ' never newer.
        Return ver <> Nothing AndAlso (than = Nothing OrElse New Version(ver) > New Version(than))
    End Function
    Sub StartDownload()
        ' The timer is there before the download thread can stop it.
        myTimer = New System.Windows.Forms.Timer()
        ' A Forms timer fires Tick on the thread that created it, so the counter runs there, once
        ' a second, until a worker disables it.
        myTimer.Interval = 1000
        myTimer.Enabled = True
        AddHandler myTimer.Tick, AddressOf Me.Download_Counter
        thd = New Thread(AddressOf Download)
        thd.Start()
    End Sub
    Private Sub Download()
        Try
            Dim myRequest As WebRequest
            Dim myResponse As WebResponse
            ' This first request only reads ContentLength, which can be -1 when the server sends
            ' none; WebClient then requests the file again.
            myRequest = WebRequest.Create(RemoteFileAddress)
            myResponse = myRequest.GetResponse()
            Me.TotalFileSize = myResponse.ContentLength
            ' The old file is deleted first so the counter does not report its size, and the
            ' attributes are reset so that a read-only flag does not block the delete.
            If File.Exists(LocalExeUpdateFile) Then
                File.SetAttributes(LocalExeUpdateFile, FileAttributes.Normal)
                File.Delete(LocalExeUpdateFile)
            End If
            myResponse.Close()
            Dim wc As New WebClient()
            wc.DownloadFile(RemoteFileAddress, LocalExeUpdateFile)
            myTimer.Enabled = False
            RaiseEvent OnDownloadFinished(Nothing, New EventArgs)
        Catch ex As WebException
            myTimer.Enabled = False
            If Not Me.UserCanceled Then
                RaiseEvent OnFailed(FrResource.GetText("frmUpt.DownloadFail"))
            End If
        Catch ex As Exception
            ' Thread.Abort from CancelAll lands here, and UserCanceled keeps it from being
            ' reported.
            myTimer.Enabled = False
            If Not Me.UserCanceled Then
                RaiseEvent OnFailed(ex.ToString)
            End If
        End Try
    End Sub
    Private Sub Download_Counter(ByVal sender As Object, ByVal e As EventArgs)
        If File.Exists(LocalExeUpdateFile) Then
            Try
                ' Reads the partial file's current size, such as 300,000 of 1,200,000 bytes; if
                ' the read fails, the error is ignored and the next tick tries again.
                downloadFinished = FileLen(LocalExeUpdateFile)
                downloadTotal = Me.TotalFileSize
                RaiseEvent OnDownloadCount()
            Catch
            End Try
        End If
    End Sub
    Public Sub CancelAll()
        ' The flag is set before the abort so the worker's catch blocks already see it.
        Me.UserCanceled = True
        Try
            If Not thd Is Nothing AndAlso thd.IsAlive Then
                thd.Abort()
            End If
        Catch
        End Try
    End Sub
End Class
