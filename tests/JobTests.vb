' One test for each job, through the form and its QuareNo over the serial line to the stand-in.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share the single form and QuareNo that Rig builds and run one at a time, so
''' calibration and lift state carry over from one test to the next in whatever order they run.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub LiveStateFollowsTheStandIn()
        ' Zeroing at zero input makes later readings proportional to their inputs. WaitForQueue
        ' lets the zero commands land before the inputs change.
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        Rig.SetInputs(0, 0, 0)
        Dyn.CalZero(Dyn.DynSignal.Speed)
        Dyn.CalZero(Dyn.DynSignal.ForwardTorque)
        Dyn.CalZero(Dyn.DynSignal.AxleWeight)
        Rig.WaitForQueue(Dyn)

        ' The weight is read back instead of being asserted as 1000, because
        ' SpanWeightToTypedTarget, if it ran first, leaves a weight gain other than 1.
        Rig.SetInputs(3, 12, 1000)
        Assert.True(Dyn.HasPower)
        Assert.True(Dyn.IsReady)
        Assert.Equal(3, Dyn.Speed(Speed.SpeedUnits.SpeedUnitsMph), 2)
        Assert.Equal(12, Dyn.Torque(Torque.TorqueUnits.TorqueUnitsFootPounds), 2)
        Dim Weight1000 As Double = Dyn.DAXWeight(Weight.WeightUnits.WeightUnitsPounds)
        ' Speed shows as 000.0, torque as 000.00, and weight as five whole digits.
        Assert.Equal("003.0", Rig.Text(Form.lblSpeedData))
        Assert.Equal("012.00", Rig.Text(Form.lblTorqueData))
        Assert.Equal(Weight1000.ToString("00000"), Rig.Text(Form.lblWeightData))
        Assert.Equal("True", Rig.Text(Form.lblHasPowerData))
        Assert.Equal("True", Rig.Text(Form.lblIsReadyData))
        ' The lift may still read Moving, so the label is compared only after the lift reports
        ' another state.
        Assert.True(Rig.WaitFor(Function() Dyn.Lift <> Dyn.LiftState.Moving))
        Assert.Equal(Dyn.Lift.ToString, Rig.Text(Form.lblLiftData))

        ' With the zero taken at 0, each scale sees 1000 instead of 500, so the reading doubles.
        ' The ±1 allows for rounding to whole pounds.
        Rig.SetInputs(3, 12, 2000)
        Assert.True(Weight1000 > 0)
        Assert.InRange(Dyn.DAXWeight(Weight.WeightUnits.WeightUnitsPounds), 2 * Weight1000 - 1, 2 * Weight1000 + 1)

        ' The device clears its 240 V power bit, so HasPower and IsReady both read False.
        Rig.SetInputs(0, 0, 0, "off")
        Assert.False(Dyn.HasPower)
        Assert.False(Dyn.IsReady)
        Assert.Equal("False", Rig.Text(Form.lblHasPowerData))
        Rig.SetInputs(0, 0, 0)
        ' Waiting for readiness means the next test starts from a ready device.
        Assert.True(Rig.WaitFor(Function() CommonData.LastDynIsReady))
    End Sub

    <Fact>
    Public Sub LiftUpAndDown()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        ' Click returns the info text immediately, but the lift state arrives with later polls.
        Assert.Equal("Command complete ...", Rig.Click(Form.btnLiftUp))
        Assert.True(Rig.WaitFor(Function() Dyn.Lift = Dyn.LiftState.Up AndAlso Rig.Text(Form.lblLiftData) = "Up"))
        Assert.Equal("Command complete ...", Rig.Click(Form.btnLiftDown))
        Assert.True(Rig.WaitFor(Function() Dyn.Lift = Dyn.LiftState.Down AndAlso Rig.Text(Form.lblLiftData) = "Down"))
    End Sub

    <Fact>
    Public Sub ZeroSpeed()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        ' 0.7 mph reads as non-zero yet stays under the 1 mph above which the device refuses
        ' calibration with ERROR_ROLLER_MOVING.
        Rig.SetInputs(0.7, 0, 0)
        Assert.NotEqual(0, Dyn.Speed(Speed.SpeedUnits.SpeedUnitsMph))
        Assert.Equal("Zero complete ...", Rig.Click(Form.btnZeroSpeed))
        Assert.True(Rig.WaitFor(Function() Dyn.Speed(Speed.SpeedUnits.SpeedUnitsMph) = 0))
    End Sub

    <Fact>
    Public Sub ZeroTorque()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        Rig.SetInputs(0, 10, 0)
        Assert.NotEqual(0, Dyn.Torque(Torque.TorqueUnits.TorqueUnitsFootPounds))
        Assert.Equal("Zero complete ...", Rig.Click(Form.btnZeroTorque))
        Assert.True(Rig.WaitFor(Function() Dyn.Torque(Torque.TorqueUnits.TorqueUnitsFootPounds) = 0))
    End Sub

    <Fact>
    Public Sub ZeroWeight()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        Rig.SetInputs(0, 0, 150)
        Assert.NotEqual(0, Dyn.DAXWeight(Weight.WeightUnits.WeightUnitsPounds))
        Assert.Equal("Zero complete ...", Rig.Click(Form.btnZeroWeight))
        Assert.True(Rig.WaitFor(Function() Dyn.DAXWeight(Weight.WeightUnits.WeightUnitsPounds) = 0))
    End Sub

    <Fact>
    Public Sub SpanWeightToTypedTarget()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        Rig.SetInputs(0, 0, 0)
        Dyn.CalZero(Dyn.DynSignal.AxleWeight)
        Dyn.SetLift(Dyn.LiftState.Up)
        Rig.WaitForQueue(Dyn)
        Assert.True(Rig.WaitFor(Function() CommonData.LastDynLiftState = Dyn.LiftState.Up))
        ' With the zero at 0, a scale load of 3900 must read 4000 afterwards, so the span scales
        ' the weight gain by 4000/3900, about 1.026.
        Rig.SetInputs(0, 0, 3900)
        Form.Invoke(New MethodInvoker(Sub() Form.txtTargetWeightData.Text = "4000"))

        Assert.Equal("Span complete ...", Rig.Click(Form.btnSpanWeight))
        Assert.True(Rig.WaitFor(Function() Rig.Text(Form.lblWeightData) = "04000"))
        Assert.Equal(4000, Dyn.DAXWeight(Weight.WeightUnits.WeightUnitsPounds))
    End Sub

    <Fact>
    Public Sub DynTestSendsTablesThenStartsAndStops()
        Dim Dyn = Rig.Dyn()
        ' Only the lines after Mark belong to this test. GET_ lines are dropped because the device
        ' logs every poll except GET_READINGS.
        Dim Mark As Integer = Rig.StandInLog().Length
        Assert.True(Dyn.StartTest(Dyn.DynTestType.VehSim, 3000, 10, 5))
        Rig.WaitForQueue(Dyn)
        Dyn.StopTest()
        Rig.WaitForQueue(Dyn)

        Dim Received = Rig.StandInLog().Skip(Mark).Where(Function(Line) Not Line.StartsWith("GET_")).ToArray()
        Assert.Equal({"DOWNLOAD_SPEED", "DOWNLOAD_HOT_SPEED", "DOWNLOAD_ACCEL", "DOWNLOAD_ACCEL", "DOWNLOAD_HOT_ACCEL", "DOWNLOAD_HOT_ACCEL", "START_AUTO_LOAD", "STOP_AUTO_LOAD"},
                     Received.Select(Function(Line) Line.Split(" "c)(0)).ToArray())
        ' Checksum or unknown-command failures would show here, since the device answers any other
        ' defined command with ERROR_NONE.
        Assert.All(Received, Sub(Line) Assert.EndsWith("ERROR_NONE", Line))

        ' These setters queue commands, so each result is polled for until the reported state
        ' follows.
        Dyn.AbsorberEnabled = True
        Assert.True(Rig.WaitFor(Function() Dyn.AbsorberEnabled))
        Dyn.AbsorberEnabled = False
        Assert.True(Rig.WaitFor(Function() Not Dyn.AbsorberEnabled))
        Dyn.SetMotor(Dyn.MotorState.On)
        Assert.True(Rig.WaitFor(Function() Dyn.CurrentMotorStatus = Dyn.MotorStatus.Enabled))
        Dyn.SetMotor(Dyn.MotorState.Off)
        Assert.True(Rig.WaitFor(Function() Dyn.CurrentMotorStatus = Dyn.MotorStatus.Disabled))

        ' The setpoint goes out in tenths of a foot-pound, whatever units it is given in.
        Peer.Dyn().SetTorque(100, Torque.TorqueUnits.TorqueUnitsMeterNewtons)
        ' CShort rounds to the nearest tenth instead of truncating.
        Dim Tenths As Short = CShort(Torque.Convert(100, Torque.TorqueUnits.TorqueUnitsMeterNewtons, Torque.TorqueUnits.TorqueUnitsFootPounds) * 10)
        Assert.True(Rig.WaitFor(Function() Peer.TorqueValue = Tenths))
    End Sub

    <Fact>
    Public Sub ConfigWritesMissingKeysAndReadsWrittenValues()
        Dim FileName As String = Path.Combine(Rig.Folder, "JOB.XML")
        File.WriteAllText(FileName, "<CONFIG/>")
        Dim Cfg = Config.GetInstance(FileName)

        ' A missing key returns its default and, as the XML check shows, is also written into the
        ' file.
        Assert.Equal(7, Cfg.ReadInteger("Test/Job", "Missing", 7))
        Cfg.WriteText("Test/Job", "Written", "abc")

        Dim Xml As New Xml.XmlDocument
        Xml.Load(FileName)
        Assert.Equal("7", Xml.SelectSingleNode("/CONFIG/Test/Job/Missing").InnerText)
        Assert.Equal("abc", Xml.SelectSingleNode("/CONFIG/Test/Job/Written").InnerText)
        Assert.Equal("abc", Cfg.ReadText("Test/Job", "Written", "default"))

        ' Deleting an entry removes all of its children.
        Cfg.WriteText("Test/Job/List", "A", "1")
        Cfg.WriteText("Test/Job/List", "B", "2")
        Cfg.DeleteElement("Test/Job", "List")
        Xml.Load(FileName)
        ' The List element stays with no children, so SelectSingleNode returns a node rather than
        ' Nothing.
        Assert.Equal(0, Xml.SelectSingleNode("/CONFIG/Test/Job/List").ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub LogReceivesLinesAtOrUnderTheLogLevel()
        Rig.Form()
        Dim FileName As String = LogFunctions.GetLogFileName()
        Assert.Equal("QUARENO-Util-" & Date.Now.ToString("yyyyMMdd") & ".txt", Path.GetFileName(FileName))
        ' A fresh token keeps earlier lines in the same day's log from satisfying these checks.
        Dim Token As String = Guid.NewGuid.ToString
        ' Critical is written and Error is not, so the log level in use lies between them.
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "LogTest", "written-" & Token)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "LogTest", "skipped-" & Token)

        Dim Lines As String = File.ReadAllText(FileName)
        Assert.Contains("written-" & Token, Lines)
        Assert.DoesNotContain("skipped-" & Token, Lines)
    End Sub

End Class
