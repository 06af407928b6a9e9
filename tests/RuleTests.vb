' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests

    ''' <summary>
    ''' The test runs in two phases. First, with power off, every calibration and lift button must
    ''' return an error text. Then, with power back but speed, torque and weight nonzero, the three
    ''' zero buttons must still refuse. The final SetInputs returns all readings to zero.
    ''' </summary>
    <Fact>
    Public Sub FormRefusesZerosWithoutPowerOrAboveTheLimits()
        Dim Form = Rig.Form()
        Rig.SetInputs(0, 0, 0, "off")
        ' Clicking only after the form has seen the power loss makes each message reflect the new
        ' state rather than a reading taken before it.
        Assert.True(Rig.WaitFor(Function() Not CommonData.LastDynHasPower))
        Assert.Equal("Dyn problem or speed is too high!", Rig.Click(Form.btnZeroSpeed))
        Assert.Equal("Dyn problem or torque is too high!", Rig.Click(Form.btnZeroTorque))
        Assert.Equal("Dyn problem or weight is too high!", Rig.Click(Form.btnZeroWeight))
        Assert.Equal("Dyn problem!", Rig.Click(Form.btnSpanWeight))
        Assert.Equal("Dyn problem!", Rig.Click(Form.btnLiftUp))
        Assert.Equal("Dyn problem!", Rig.Click(Form.btnLiftDown))

        ' The zero messages are the same texts as before, but now only the nonzero readings can
        ' trigger them. Span and lift are not clicked in this phase.
        Rig.SetInputs(2, 40, 1000)
        Assert.True(Rig.WaitFor(Function() CommonData.LastDynHasPower))
        Assert.Equal("Dyn problem or speed is too high!", Rig.Click(Form.btnZeroSpeed))
        Assert.Equal("Dyn problem or torque is too high!", Rig.Click(Form.btnZeroTorque))
        Assert.Equal("Dyn problem or weight is too high!", Rig.Click(Form.btnZeroWeight))
        Rig.SetInputs(0, 0, 0)
    End Sub

    <Fact>
    Public Sub FormRefusesSpanWithLiftDownOrTargetOutOfRange()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        ' The weight of 1000 set here is the measured weight that the 4000 target is later
        ' compared against.
        Rig.SetInputs(0, 0, 1000)
        Dyn.SetLift(Dyn.LiftState.Down)
        ' The lift is set on the device, but the form only knows the state once LastDynLiftState
        ' has caught up, so the test waits for it before clicking.
        Assert.True(Rig.WaitFor(Function() CommonData.LastDynLiftState = Dyn.LiftState.Down))
        Assert.Equal("Dyn lift is not up!", Rig.Click(Form.btnSpanWeight))

        Dyn.SetLift(Dyn.LiftState.Up)
        Assert.True(Rig.WaitFor(Function() CommonData.LastDynLiftState = Dyn.LiftState.Up))
        ' 999 must fail as too low and 9001 as too high. 4000 passes both range checks but is far
        ' from the measured 1000, so it hits the difference check instead.
        For Each Target In {"999", "9001", "4000"}
            ' The text box belongs to the UI thread, so it is written through Invoke rather than
            ' directly from the test thread.
            Form.Invoke(New MethodInvoker(Sub() Form.txtTargetWeightData.Text = Target))
            Dim Expected As String = If(Target = "999", "Target weight is too low!", If(Target = "9001", "Target weight is too high!", "Target weight vs. measured weight difference is too large!"))
            Assert.Equal(Expected, Rig.Click(Form.btnSpanWeight))
        Next
    End Sub

    <Fact>
    Public Sub TargetBoxKeepsOnlyDigits()
        Dim Form = Rig.Form()
        ' OnKeyPress is protected on Control, so reflection is used to raise a KeyPress on the box
        ' as if a key had been typed. This runs the form's own handler.
        Dim OnKeyPress = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim Handled = Function(Key As Char) Form.Invoke(New Func(Of Boolean)(Function()
                                                                                  ' The text is reset to "12" before every key so that
                                                                                  ' each result depends only on that key.
                                                                                  Form.txtTargetWeightData.Text = "12"
                                                                                  Dim e As New KeyPressEventArgs(Key)
                                                                                  OnKeyPress.Invoke(Form.txtTargetWeightData, {e})
                                                                                  Return e.Handled
                                                                              End Function))
        ' Handled is False when the character is let through and True when the box's handler
        ' swallows it.
        Assert.False(Handled("5"c))
        Assert.True(Handled("a"c))
        Assert.True(Handled("-"c))
        ' Backspace must pass through, or digits could not be deleted.
        Assert.False(Handled(ChrW(Keys.Back)))
    End Sub

    <Fact>
    Public Sub DeviceErrorReachesLastDynErrorAndTheForm()
        Dim Form = Rig.Form(), Dyn = Rig.Dyn()
        ' The nonzero speed makes the zero-torque request produce a device error instead of a
        ' form-side refusal.
        Rig.SetInputs(5, 10, 0)
        ' The form's text ends with the error's enum name, and the assertion below requires the
        ' same value in Dyn.LastDynError.
        Assert.Equal("Zero error ... ERROR_ROLLER_MOVING", Rig.Click(Form.btnZeroTorque))
        Assert.Equal(Dyn.DynErrors.ERROR_ROLLER_MOVING, Dyn.LastDynError)
        Rig.SetInputs(0, 0, 0)
    End Sub

    <Fact>
    Public Sub BadChecksumAndWrongEchoCountAsCommFailures()
        Dim Dyn = Peer.Dyn()
        Assert.True(Rig.WaitFor(Function() Dyn.IsReady))
        For Each Fault In {"checksum", "echo"}
            ' Peer.Mode is shared with the peer, which reads it when answering each request.
            Peer.Mode = Fault
            Assert.True(Rig.WaitFor(Function() Not Dyn.IsReady))
            ' The health-check count is taken while the link is down, so the test only needs a
            ' rise after the good replies resume, not an exact number.
            Dim HealthChecks As Integer = Peer.Count(Packet.PacketCommand.HEALTH_CHECK)
            Peer.Mode = "good"
            ' The first good reply after the failures reruns the start-up batch.
            Assert.True(Rig.WaitFor(Function() Dyn.IsReady))
            Assert.True(Peer.Count(Packet.PacketCommand.HEALTH_CHECK) > HealthChecks)
        Next
    End Sub

    <Fact>
    Public Sub GoodRetryIsTakenAndAShortReplyStopsNoPolling()
        Dim Dyn = Peer.Dyn()
        Assert.True(Rig.WaitFor(Function() Dyn.IsReady))
        ' Every first attempt has a bad checksum and every second one is good.
        Peer.Mode = "retry"
        ' The wait must run out without Dyn ever going not-ready. A bad first attempt followed by
        ' a good retry therefore does not count as a comm failure.
        Assert.False(Rig.WaitFor(Function() Not Dyn.IsReady, 3))
        ' A reply too short for its handler drops that reply only.
        Dim Polls As Integer = Peer.Count(Packet.PacketCommand.GET_READINGS)
        Peer.Mode = "short"
        ' More than three further GET_READINGS requests must arrive while every reply is short,
        ' which shows that polling keeps going.
        Assert.True(Rig.WaitFor(Function() Peer.Count(Packet.PacketCommand.GET_READINGS) > Polls + 3))
        Peer.Mode = "good"
        Polls = Peer.Count(Packet.PacketCommand.GET_READINGS)
        Assert.True(Rig.WaitFor(Function() Peer.Count(Packet.PacketCommand.GET_READINGS) > Polls + 3))
    End Sub

    <Fact>
    Public Sub AsmLoadCorrectionIsLimitedToTwoDownAndOneUp()
        ' The peer's slopes are 0.7 at 15 mph and 1.2 at 25 mph: 10 hp becomes 8 and 11 hp.
        Dim Dyn = Peer.Dyn()
        Assert.True(Rig.WaitFor(Function() Dyn.IsReady))
        ' Clearing SpeedTable lets the wait below detect a table sent by this test and not one
        ' left over from an earlier run.
        Peer.SpeedTable = Nothing
        Dyn.StartTest(Dyn.DynTestType.ASM5015, 3000, 10, 5, 0, 10, 0, 10, 0)
        Assert.True(Rig.WaitFor(Function() Peer.SpeedTable IsNot Nothing))
        ' Entries are Int16 values of torque in lb-ft times 10. Byte offsets 30 and 50 are entries
        ' 15 and 25, the mph points. 10 × 0.7 = 7 is limited to 8, and 10 × 1.2 = 12 is limited to
        ' 11.
        Assert.Equal(CInt(Dyn.ComputeTorqueLbFtFromHorsePower(15, 8) * 10), BitConverter.ToInt16(Peer.SpeedTable, 30))
        Assert.Equal(CInt(Dyn.ComputeTorqueLbFtFromHorsePower(25, 11) * 10), BitConverter.ToInt16(Peer.SpeedTable, 50))
        Dyn.StopTest()
    End Sub

    <Fact>
    Public Sub PacketFramesAndNamesCommands()
        ' The second byte counts the whole frame: 3 with no data and 4 with one data byte. The
        ' last byte is the checksum.
        Assert.Equal(New Byte() {&H80, 3, &H83}, New RequestPacket(Packet.PacketCommand.CLY_VERSION).GetBytes())
        Dim ZeroWeight As New RequestPacket(Packet.PacketCommand.CALIBRATE_ZERO, New Byte() {5})
        Assert.Equal(New Byte() {&H94, 4, 5, &H98}, ZeroWeight.GetBytes())
        Assert.Equal("Calibrate_A/D_Channel_Offset", ZeroWeight.GetCommandLongName(&H94))
        ' A code with no known name comes back as "?-" followed by its hex value.
        Assert.Equal("?-82", ZeroWeight.GetCommandLongName(&H82))
    End Sub

    <Fact>
    Public Sub ConfigReadsInvalidTextAsTheInvalidDefault()
        Dim FileName As String = Path.Combine(Rig.Folder, "RULE.XML")
        File.WriteAllText(FileName, "<CONFIG><S><Int>x1</Int><Dbl>x</Dbl><Yes>yes</Yes><No>0</No></S></CONFIG>")
        Dim Cfg = Config.GetInstance(FileName)
        ' "x1" is not an integer, so the result is the fourth argument, 9, rather than the default
        ' 5.
        Assert.Equal(9, Cfg.ReadInteger("S", "Int", 5, 9))
        ' After the failed read, the text reads as "9", so the invalid default is written back
        ' into the stored settings.
        Assert.Equal("9", Cfg.ReadText("S", "Int", ""))
        Assert.Equal(1.25, Cfg.ReadDouble("S", "Dbl", 5, 1.25))
        ' "yes" and "0" are parsed as True and False, overriding the opposite defaults.
        Assert.True(Cfg.ReadBoolean("S", "Yes", False))
        Assert.False(Cfg.ReadBoolean("S", "No", True))
    End Sub

    <Fact>
    Public Sub FilterTakesMedianOrAverageOnlyAboveTheTrigger()
        Dim Dyn = Rig.Dyn(), Now As Long = Date.Now.Ticks
        Dim Points = {10.0, 1, 2, 3, 100}.Select(Function(Value) New Dyn.DataPoint(Value, Now)).ToArray()
        ' Sorted, the values are 1, 2, 3, 10, 100, giving a median of 3. The average is 116 / 5 =
        ' 23.2.
        Assert.Equal(3, Dyn.DynFilterDataPoint("Median", Points, 1, 5).Value)
        Assert.Equal(23.2, Dyn.DynFilterDataPoint("Average", Points, 1, 5).Value, 6)
        ' Without the 3, the sorted values are 1, 2, 10, 100, so the median is (2 + 10) / 2 = 6.
        Assert.Equal(6, Dyn.DynFilterDataPoint("Median", Points.Where(Function(Point) Point.Value <> 3).ToArray(), 1, 4).Value)
        ' With the third argument at 1000, no filtering happens and the first point, 10, comes
        ' back.
        Assert.Equal(10, Dyn.DynFilterDataPoint("Median", Points, 1000, 5).Value)
        ' Points dated three seconds back are also passed over, and the first value is returned
        ' unfiltered.
        Dim Stale = Points.Select(Function(Point) New Dyn.DataPoint(Point.Value, Now - 3 * TimeSpan.TicksPerSecond)).ToArray()
        Assert.Equal(10, Dyn.DynFilterDataPoint("Median", Stale, 1, 5).Value)
    End Sub

    <Fact>
    Public Sub UnitConversionsRoundTripWhereClaimed()
        Assert.Equal(100, Power.Convert(Power.Convert(100, Power.PowerUnits.PowerUnitsHorsePower, Power.PowerUnits.PowerUnitsKiloWatt), Power.PowerUnits.PowerUnitsKiloWatt, Power.PowerUnits.PowerUnitsHorsePower), 6)
        Assert.Equal(100, Torque.Convert(Torque.Convert(100, Torque.TorqueUnits.TorqueUnitsFootPounds, Torque.TorqueUnits.TorqueUnitsMeterNewtons), Torque.TorqueUnits.TorqueUnitsMeterNewtons, Torque.TorqueUnits.TorqueUnitsFootPounds), 6)
        Assert.Equal(100, Temperature.ConvertTemperature(212, Temperature.TemperatureUnits.TemperatureUnitsFahrenheit, Temperature.TemperatureUnits.TemperatureUnitsCelsius), 6)
        Assert.Equal(212, Temperature.ConvertTemperature(100, Temperature.TemperatureUnits.TemperatureUnitsCelsius, Temperature.TemperatureUnits.TemperatureUnitsFahrenheit), 6)
        Assert.Equal(0, Temperature.ConvertTemperature(491.67, Temperature.TemperatureUnits.TemperatureUnitsRankine, Temperature.TemperatureUnits.TemperatureUnitsCelsius), 6)
        Assert.Equal(1, Length.Convert(12, Length.LengthUnits.LengthUnitsInches, Length.LengthUnits.LengthUnitsFeet), 6)
        ' 60 mph × 1.609344 = 96.56064 kph, and 10 lb × 0.453592 = 4.53592 kg, both checked to six
        ' decimal places.
        Assert.Equal(96.56064, Speed.Convert(60, Speed.SpeedUnits.SpeedUnitsMph, Speed.SpeedUnits.SpeedUnitsKph), 6)
        Assert.Equal(4.53592, Weight.Convert(10, Weight.WeightUnits.WeightUnitsPounds, Weight.WeightUnits.WeightUnitsKilograms), 6)
    End Sub

End Class
