''' <summary>
''' Test rig: the form on its own UI thread, joined by its own QuareNo to the dyn stand-in that
''' tests/run starts in QUARENO_TEST_DIR, with the stand-in's input file and command log.
''' </summary>
Module Rig
    Public ReadOnly Folder As String = Environment.GetEnvironmentVariable("QUARENO_TEST_DIR")
    Public Const ConfigText As String = "<CONFIG><Dyn><Default><CommPort>{0}</CommPort><LiftTransitionTime>1</LiftTransitionTime>{1}</Default></Dyn></CONFIG>"
    Private MyForm As QUARENO_Util_Form

    Public Function Form() As QUARENO_Util_Form
        If MyForm Is Nothing Then
            CommonData.PrimaryConfigFile = Path.Combine(Folder, "CONFIG.XML")
            File.WriteAllText(CommonData.PrimaryConfigFile, String.Format(ConfigText, Path.Combine(Folder, "dyn"), ""))
            SetInputs(0, 0, 0)
            Dim Shown As New ManualResetEvent(False)
            Dim UiThread As New Thread(Sub()
                                           Dim NewForm As New QUARENO_Util_Form
                                           AddHandler NewForm.Shown, Sub()
                                                                         MyForm = NewForm
                                                                         Shown.Set()
                                                                     End Sub
                                           Application.Run(NewForm)
                                       End Sub)
            UiThread.IsBackground = True
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.Start()
            Assert.True(Shown.WaitOne(60000))
            WaitFor(Function() CommonData.LastDynIsReady)
        End If
        Return MyForm
    End Function

    Public Function Dyn() As Dyn
        Form()
        Return CommonData.MyDyn
    End Function

    ''' <summary>
    ''' Writes the stand-in's inputs and waits until the form has shown a poll made after them.
    ''' </summary>
    Public Sub SetInputs(ByVal Speed As Double, ByVal Torque As Double, ByVal Weight As Double, Optional ByVal Power As String = "on")
        File.WriteAllText(Path.Combine(Folder, "input.txt"), String.Format(Globalization.CultureInfo.InvariantCulture,
                          "speed={0}{4}torque={1}{4}weight={2}{4}temperature=25{4}power={3}{4}", Speed, Torque, Weight, Power, vbLf))
        Thread.Sleep(800)
    End Sub

    ''' <summary>
    ''' Presses a button on the UI thread and returns the form's information text afterwards.
    ''' </summary>
    Public Function Click(ByVal Button As Button) As String
        Form.Invoke(New MethodInvoker(AddressOf Button.PerformClick))
        Return Text(Form.lblInfo1)
    End Function

    Public Function Text(ByVal Control As Control) As String
        Return Form.Invoke(New Func(Of String)(Function() Control.Text))
    End Function

    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 10) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub WaitForQueue(ByVal Dyn As Dyn)
        Assert.True(WaitFor(Function() Dyn.CurrentCommandQueueCount = 0))
        Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' The commands the stand-in has received, one "COMMAND STATUS" line each.
    ''' </summary>
    Public Function StandInLog() As String()
        Using Reader As New StreamReader(New FileStream(Path.Combine(Folder, "standin.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return Reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function
End Module
