Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Helpers of the tests: one thread for every window, waits that keep the messages flowing, the
''' program's settings file, the GNetPlus ports file and the reader stand-in.
''' </summary>
Friend Module Ui

    Private ReadOnly m_oQueue As New BlockingCollection(Of Action)
    Private m_oThread As Thread

    ''' <summary>
    ''' Runs oAction on the one thread that all the tests' windows live on, and passes on what it
    ''' throws.
    ''' </summary>
    Sub Run(ByVal oAction As Action)
        SyncLock m_oQueue
            If m_oThread Is Nothing Then
                m_oThread = New Thread(Sub()
                                           For Each oNext As Action In m_oQueue.GetConsumingEnumerable()
                                               oNext()
                                           Next
                                       End Sub) With {.IsBackground = True}
                m_oThread.SetApartmentState(ApartmentState.STA)
                m_oThread.Start()
            End If
        End SyncLock
        Dim oError As ExceptionDispatchInfo = Nothing
        Using oDone As New ManualResetEventSlim
            m_oQueue.Add(Sub()
                             Try
                                 oAction()
                             Catch ex As Exception
                                 oError = ExceptionDispatchInfo.Capture(ex)
                             End Try
                             oDone.Set()
                         End Sub)
            oDone.Wait()
        End Using
        If oError IsNot Nothing Then oError.Throw()
    End Sub

    ''' <summary>
    ''' Handles messages until bCondition holds or iTimeout milliseconds pass.
    ''' </summary>
    Function WaitFor(ByVal bCondition As Func(Of Boolean), Optional ByVal iTimeout As Integer = 5000) As Boolean
        Dim oClock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until bCondition()
            If oClock.ElapsedMilliseconds > iTimeout Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Sub Pump(ByVal iMilliseconds As Integer)
        WaitFor(Function() False, iMilliseconds)
    End Sub

    ''' <summary>
    ''' A private member of oObject by name: a field, or a property such as a WithEvents field.
    ''' </summary>
    Function Member(ByVal oObject As Object, ByVal szName As String) As Object
        Const FLAGS As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim oType As Type = oObject.GetType()
        Do Until oType Is Nothing
            Dim oField As FieldInfo = oType.GetField(szName, FLAGS)
            If oField IsNot Nothing Then Return oField.GetValue(oObject)
            Dim oProperty As PropertyInfo = oType.GetProperty(szName, FLAGS)
            If oProperty IsNot Nothing Then Return oProperty.GetValue(oObject, Nothing)
            oType = oType.BaseType
        Loop
        Throw New MissingMemberException(oObject.GetType().Name, szName)
    End Function

    ''' <summary>
    ''' Calls a private method of oObject.
    ''' </summary>
    Function Invoke(ByVal oObject As Object, ByVal szName As String, ByVal ParamArray oArgs() As Object) As Object
        Return oObject.GetType().GetMethod(szName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oObject, oArgs)
    End Function

    ''' <summary>
    ''' The folder and settings file that frmMain reads through My.Application.Info: under the test
    ''' runner, the tests' own folder and Tests.ini.
    ''' </summary>
    ReadOnly Property SettingsFile As String
        Get
            With RFIDConfigure.My.MyProject.Application.Info
                Return Path.Combine(.DirectoryPath, .AssemblyName & ".ini")
            End With
        End Get
    End Property

    ''' <summary>
    ''' A fresh copy of the shipped RFIDConfigure.ini as the program's settings, with szExtra
    ''' added, and a new empty ports file.
    ''' </summary>
    Sub NewMachine(Optional ByVal szExtra As String = "")
        File.WriteAllText(SettingsFile, File.ReadAllText(Path.Combine(Path.GetDirectoryName(SettingsFile), "RFIDConfigure.ini")) & szExtra)
        Dim szPorts As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("GNETPLUS_PORTS", szPorts)
    End Sub

    ReadOnly Property PortsFile As String
        Get
            Return Environment.GetEnvironmentVariable("GNETPLUS_PORTS")
        End Get
    End Property

    ''' <summary>
    ''' Opens frmMain as the program's start does, through My.MyApplication's OnCreateMainForm.
    ''' </summary>
    Function OpenMain() As RFIDConfigure.frmMain
        Dim oApplication As Object = RFIDConfigure.My.MyProject.Application
        Invoke(oApplication, "OnCreateMainForm")
        Dim oForm As RFIDConfigure.frmMain = CType(Member(oApplication, "MainForm"), RFIDConfigure.frmMain)
        oForm.Show()
        Pump(100)
        Return oForm
    End Function

    ''' <summary>
    ''' Runs oAction on frmMain opened as the program opens it, and closes it after.
    ''' </summary>
    Sub WithMain(ByVal oAction As Action(Of RFIDConfigure.frmMain))
        Dim oForm As RFIDConfigure.frmMain = OpenMain()
        Try
            oAction(oForm)
        Finally
            CloseMain(oForm)
        End Try
    End Sub

    ''' <summary>
    ''' Closes frmMain and its GNetPlus control, whose timer would otherwise go on after the form.
    ''' </summary>
    Sub CloseMain(ByVal oForm As RFIDConfigure.frmMain)
        Dim oGNetPlus As Object = Member(Member(oForm, "m_oMSComm"), "m_oMSComm")
        If Not oForm.IsDisposed Then oForm.Dispose()
        oGNetPlus.PortOpen = False
        CType(Member(oGNetPlus, "m_oTimer"), System.Windows.Forms.Timer).Dispose()
    End Sub

    Function Status(ByVal oForm As RFIDConfigure.frmMain) As String
        Return oForm.StatusLabel.Text
    End Function

End Module

''' <summary>
''' The reader stand-in of stubs/Reader, run as its own process on a free loopback port.
''' </summary>
Friend Class Reader
    Implements IDisposable

    Private ReadOnly m_oProcess As Process
    Private ReadOnly m_oOutput As New List(Of String)
    Public ReadOnly PortName As String

    Sub New(ByVal szPort As String, ByVal szIdentity As String, ByVal szDeviceName As String, ByVal szVersion As String, Optional ByVal szRegistersFile As String = Nothing)
        PortName = szPort
        Dim oStart As New ProcessStartInfo("mono", String.Join(" ", {"Reader.exe", szPort, "0", szIdentity, szDeviceName, szVersion, szRegistersFile}).Trim()) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .WorkingDirectory = Path.GetDirectoryName(GetType(Reader).Assembly.Location)}
        m_oProcess = Process.Start(oStart)
        AddHandler m_oProcess.OutputDataReceived, Sub(oSender, e)
                                                      If e.Data IsNot Nothing Then SyncLock m_oOutput : m_oOutput.Add(e.Data) : End SyncLock
                                                  End Sub
        m_oProcess.BeginOutputReadLine()
        For i As Integer = 1 To 1000
            If Output.Count > 0 Then Return
            Thread.Sleep(10)
        Next
        Throw New TimeoutException("reader did not start")
    End Sub

    ReadOnly Property Output As List(Of String)
        Get
            SyncLock m_oOutput
                Return New List(Of String)(m_oOutput)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Sends a line of card data, as if typed on the reader's input.
    ''' </summary>
    Sub Card(ByVal szData As String)
        m_oProcess.StandardInput.WriteLine(szData)
        m_oProcess.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Ends the reader as its input closes, which takes its port out of the ports file.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        If m_oProcess.HasExited Then Return
        m_oProcess.StandardInput.Close()
        If Not m_oProcess.WaitForExit(10000) Then m_oProcess.Kill()
        m_oProcess.WaitForExit()
    End Sub

End Class
