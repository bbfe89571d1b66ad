' Pops or queries an OPOS cash drawer through late-bound reflection calls, using the executable's
' own file name as the logical device name, so renaming the executable targets a different
' configured device. Main either reports the drawer state with --status or opens the drawer, and
' --debug adds verbose traces and a keypress pause. Both paths follow the same device lifecycle:
' Open, ClaimDevice, enable, act, then disable, release and close in reverse order. The
' module-level debug flag is set once in Main and decides what Log prints and which extra property
' reads OpenCashDrawer makes.
Imports System
Imports System.IO
Imports System.Diagnostics
Module Program
    ' ── Debug mode ───────────────────────────────────────────────
    ' When True, every OPOS call, return code, and property value is
    ' logged to the console. Default: Off. Enabled with the --debug
    ' command-line argument.
    Private debugMode As Boolean = False
    
    Sub Main(args As String())
        ' Check for --debug command line argument
        debugMode = args.Any(Function(a) a.ToLower() = "--debug")
        
        ' Derive device name from executable filename
        ' e.g. "POSPrinter1.exe" → "POSPrinter1"
        Dim deviceName As String = Path.GetFileNameWithoutExtension(
            Process.GetCurrentProcess().MainModule.FileName)
        
        ' With both --status and --debug, status wins and its output stays a single word, because
        ' CheckDrawerStatus writes to the console directly and never goes through Log.
        If args.Any(Function(a) a.ToLower() = "--status") Then
            CheckDrawerStatus(deviceName)
            Return
        End If
        
        ' Only debug mode waits for a keypress after the run; the normal path exits as soon as
        ' OpenCashDrawer returns.
        If debugMode Then
            Console.WriteLine($"[DEBUG] Device name from filename: {deviceName}")
            OpenCashDrawer(deviceName)
            Console.WriteLine("Press any key to exit...")
            Console.ReadKey()
        Else
            OpenCashDrawer(deviceName)
        End If
    End Sub

    ''' <summary>
    ''' Prints exactly one of OPEN, CLOSED or ERROR when all goes well; a missing type, a nonzero
    ''' Open or ClaimDevice result, or any exception all collapse into ERROR with no detail.
    ''' </summary>
    Public Sub CheckDrawerStatus(deviceName As String)
        Try
            Dim opos As Type = CashDrawerType()
            If opos Is Nothing Then
                Console.WriteLine("ERROR")
                Return
            End If
            
            Dim drawer As Object = Activator.CreateInstance(opos)
            
            ' A nonzero Open result means the device was never opened, so there is nothing to
            ' close before returning.
            Dim openResult As Integer = CInt(opos.InvokeMember("Open", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, {deviceName}))
            If openResult <> 0 Then
                Console.WriteLine("ERROR")
                Return
            End If
            
            ' ClaimDevice waits up to 5000 milliseconds for exclusive access; once Open has
            ' succeeded, a failed claim must still be followed by Close.
            Dim claimResult As Integer = CInt(opos.InvokeMember("ClaimDevice", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, {5000}))
            If claimResult <> 0 Then
                opos.InvokeMember("Close", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
                Console.WriteLine("ERROR")
                Return
            End If
            
            ' The device is enabled before DrawerOpened is read, so the value comes from a
            ' claimed, enabled device.
            opos.InvokeMember("DeviceEnabled", Reflection.BindingFlags.SetProperty, Nothing, drawer, {True})
            Dim isOpen As Boolean = CBool(opos.InvokeMember("DrawerOpened", Reflection.BindingFlags.GetProperty, Nothing, drawer, Nothing))
            Console.WriteLine(If(isOpen, "OPEN", "CLOSED"))
            
            ' Teardown runs in the reverse order of setup: disable, release the claim, then close.
            opos.InvokeMember("DeviceEnabled", Reflection.BindingFlags.SetProperty, Nothing, drawer, {False})
            opos.InvokeMember("ReleaseDevice", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
            opos.InvokeMember("Close", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
            
        Catch ex As Exception
            Console.WriteLine("ERROR")
        End Try
    End Sub
    
    ''' <summary>
    ''' Messages without isDebug always print; with isDebug True they print only in debug mode, e.g.
    ''' Log("x", True) prints nothing when debugMode is False.
    ''' </summary>
    Public Sub Log(message As String, Optional isDebug As Boolean = False)
        If Not isDebug OrElse debugMode Then
            Console.WriteLine(message)
        End If
    End Sub
    
    ''' <summary>
    ''' OPOS_STANDIN, when set, is the path of an assembly whose OPOS.CashDrawer class stands in
    ''' for the COM control object; unset, the class is looked up by its ProgID.
    ''' </summary>
    Private Function CashDrawerType() As Type
        ' Either branch can return Nothing, from an unregistered ProgID or an assembly without the
        ' class, and both callers check for that; a bad path makes LoadFrom throw into the
        ' caller's Try.
        Dim standIn As String = Environment.GetEnvironmentVariable("OPOS_STANDIN")
        If String.IsNullOrEmpty(standIn) Then Return Type.GetTypeFromProgID("OPOS.CashDrawer")
        Return Reflection.Assembly.LoadFrom(standIn).GetType("OPOS.CashDrawer")
    End Function
    
    ''' <summary>
    ''' Each step's result code is checked in order, and the first nonzero code from Open or
    ''' ClaimDevice ends the run after undoing only what already succeeded.
    ''' </summary>
    Public Sub OpenCashDrawer(deviceName As String)
        Try
            Log("[DEBUG] Looking up OPOS.CashDrawer COM object...", True)
            Dim opos As Type = CashDrawerType()
            
            If opos Is Nothing Then
                Log("[ERROR] OPOS.CashDrawer not found. Is OPOS_CCOs installed?")
                Return
            End If
            
            Log("[DEBUG] COM object found.", True)
            
            Dim drawer As Object = Activator.CreateInstance(opos)
            Log("[DEBUG] Instance created.", True)
            
            Log($"[DEBUG] Calling Open(""{deviceName}"")...", True)
            Dim result As Integer = CInt(opos.InvokeMember("Open", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, {deviceName}))
            Log($"[DEBUG] Open returned: {result}", True)
            
            If result <> 0 Then
                Log($"[ERROR] Open failed with code {result}. Is the device configured in SetupOPOS?")
                Return
            End If
            
            Log("[DEBUG] Calling ClaimDevice(5000)...", True)
            result = CInt(opos.InvokeMember("ClaimDevice", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, {5000}))
            Log($"[DEBUG] ClaimDevice returned: {result}", True)
            
            If result <> 0 Then
                Log($"[ERROR] Claim failed with code {result}. Is another app using the drawer?")
                opos.InvokeMember("Close", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
                Return
            End If
            
            Log("[DEBUG] Setting DeviceEnabled = True...", True)
            opos.InvokeMember("DeviceEnabled", Reflection.BindingFlags.SetProperty, Nothing, drawer, {True})
            
            ' This read-back only feeds the debug log; the code does not check it.
            Dim enabled As Boolean = CBool(opos.InvokeMember("DeviceEnabled", Reflection.BindingFlags.GetProperty, Nothing, drawer, Nothing))
            Log($"[DEBUG] DeviceEnabled is now: {enabled}", True)
            
            Log("[DEBUG] Calling OpenDrawer()...", True)
            result = CInt(opos.InvokeMember("OpenDrawer", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing))
            Log($"[DEBUG] OpenDrawer returned: {result}", True)
            
            ' A failed OpenDrawer is reported but still falls through to the teardown, so the
            ' claim is released either way.
            If result = 0 Then
                Log("[OK] Drawer opened successfully.")
            Else
                Log($"[ERROR] OpenDrawer failed with code {result}.")
            End If
            
            ' DrawerOpened is read only in debug mode and before the device is disabled below.
            If debugMode Then
                Dim opened As Boolean = CBool(opos.InvokeMember("DrawerOpened", Reflection.BindingFlags.GetProperty, Nothing, drawer, Nothing))
                Log($"[DEBUG] DrawerOpened status: {opened}", True)
            End If
            
            Log("[DEBUG] Disabling device...", True)
            opos.InvokeMember("DeviceEnabled", Reflection.BindingFlags.SetProperty, Nothing, drawer, {False})
            Log("[DEBUG] Releasing device...", True)
            opos.InvokeMember("ReleaseDevice", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
            Log("[DEBUG] Closing device...", True)
            opos.InvokeMember("Close", Reflection.BindingFlags.InvokeMethod, Nothing, drawer, Nothing)
            Log("[DEBUG] Done.", True)
            
        Catch ex As Exception
            ' The exception message always prints and the stack trace only in debug mode; an
            ' exception thrown after ClaimDevice skips the release and close steps.
            Log($"[ERROR] Exception: {ex.Message}")
            If debugMode Then Log($"[DEBUG] Stack trace: {ex.StackTrace}", True)
        End Try
    End Sub
End Module
