' Stand-in for the OPOS CashDrawer control object (ProgID OPOS.CashDrawer) and its drawer, for
' machines without COM. Only the members that Program.vb calls are here. A configured device is a
' text file, named after its device name, in the folder named by OPOS_DEVICES; it holds OPEN or
' CLOSED, the drawer's state, and writing CLOSED into it is shutting the drawer by hand.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class CashDrawer
    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_E_DISABLED As Integer = 105
    Private Const OPOS_E_NOEXIST As Integer = 109
    Private Const OPOS_E_TIMEOUT As Integer = 112

    Private devicePath As String
    ' The claim: the device file opened for this object alone. On Linux a second handle on the
    ' file is refused while it is held, so the state is read and written through this stream.
    Private claim As FileStream

    Public Property DeviceEnabled As Boolean

    Public Function Open(deviceName As String) As Integer
        Dim path As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("OPOS_DEVICES"), ""), deviceName)
        If Not File.Exists(path) Then Return OPOS_E_NOEXIST
        devicePath = path
        Return OPOS_SUCCESS
    End Function

    ' Waits up to timeout milliseconds while another process holds the device file.
    Public Function ClaimDevice(timeout As Integer) As Integer
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do
            Try
                claim = New FileStream(devicePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Return OPOS_SUCCESS
            Catch ex As IOException
                If watch.ElapsedMilliseconds >= timeout Then Return OPOS_E_TIMEOUT
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    Public Function OpenDrawer() As Integer
        If Not DeviceEnabled Then Return OPOS_E_DISABLED
        Dim state As Byte() = Encoding.ASCII.GetBytes("OPEN")
        claim.SetLength(0)
        claim.Write(state, 0, state.Length)
        claim.Flush()
        Return OPOS_SUCCESS
    End Function

    Public ReadOnly Property DrawerOpened As Boolean
        Get
            claim.Position = 0
            Return New StreamReader(claim, Encoding.ASCII, False, 1024, True).ReadToEnd().Trim() = "OPEN"
        End Get
    End Property

    Public Function ReleaseDevice() As Integer
        If claim IsNot Nothing Then claim.Dispose()
        claim = Nothing
        Return OPOS_SUCCESS
    End Function

    Public Function Close() As Integer
        ReleaseDevice()
        devicePath = Nothing
        Return OPOS_SUCCESS
    End Function
End Class
