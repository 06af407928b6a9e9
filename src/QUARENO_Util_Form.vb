' Windows Forms utility that creates a dyn object at load, polls its readings on a timer, and lets
' an operator run zero and span calibrations and lift commands. tmrUpdate copies each reading into
' CommonData fields, and the button handlers test those fields before they send commands, so their
' limits act on values at most one tick old. Each command handler disables the controls, waits for
' the dyn's command queue to drain, clears LastDynError, issues its calls, waits again, and then
' reports LastDynError. Status text goes through UpdateInfo1Text, which logs the text, shows it in
' a label and appends it to a list that scrolls itself. tmrProcess reports every 5 seconds while
' the dyn has no power.
Option Explicit On

Public Class QUARENO_Util_Form

    ''' <summary>
    ''' Both timers start only after MyDyn has been constructed, because both tick handlers work
    ''' from the dyn or from values copied from it.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Seeds the update time with the load moment; the first tmrUpdate tick overwrites it.
        CommonData.LastDynDataUpdate = Date.Now

        Me.Text = "RENTADEX/Cylenor Utility ... Version " & CommonData.MyProgramVersion

        ' The log file name is shown only when logging is enabled at a level above zero.
        If LogFunctions.GetMyLogLevel > 0 Then
            UpdateInfo1Text("Log file is '" & LogFunctions.GetLogFileName & "'")
        End If

        UpdateInfo1Text("Starting dyn ...")

        Try
            CommonData.MyDyn = New QuareNo()
        Catch ex As Exception
            LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "OnLoad", "ex:'" & ex.Message & "'")
        End Try

        ' If the constructor threw, MyDyn is Nothing; the error is shown for 2 seconds and then
        ' the form closes, without starting the timers.
        If IsNothing(CommonData.MyDyn) Then
            UpdateInfo1Text("Error starting dyn ...")
            Threading.Thread.Sleep(2000)
            Me.Close()
            Exit Sub
        End If

        tmrUpdate.Start()
        ' Clears the label; the empty string also appends a blank row to the list but is not
        ' logged, because UpdateInfo1Text logs only non-empty text.
        UpdateInfo1Text("")

        tmrProcess.Start()

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' exit program

        SetButtonEnable(False)
        ' Controls are disabled first so no other button can be clicked while the form is closing.
        Me.Close()

    End Sub

    Private Sub btnZeroSpeed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZeroSpeed.Click

        SetButtonEnable(False)

        ' Both conditions are always evaluated because Or does not short-circuit. Speed is in mph,
        ' since tmrUpdate reads SpeedUnitsMph. For example, -1.5 mph gives Abs 1.5 > 1 and the
        ' zero is refused.
        If CommonData.LastDynHasPower = False Or Math.Abs(CommonData.LastDynSpeed) > 1 Then
            UpdateInfo1Text("Dyn problem or speed is too high!")

        Else
            UpdateInfo1Text("Performing analog speed zero ...")

            Try
                ' Allows up to 20 polls of 100 ms (about 2 s) for earlier commands to finish, so
                ' the zero commands are not queued behind them.
                WaitForCommandsComplete(20)
                ' perform analog speed cal
                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR
                ' LastDynError was reset just above, so a non-zero value after the wait reflects
                ' an error raised after that reset, normally by these calls.
                CommonData.MyDyn.CalZero(Dyn.DynSignal.Speed)
                CommonData.MyDyn.CalZero(Dyn.DynSignal.Acceleration)

                ' Allows up to 50 polls of 100 ms (about 5 s) for the zero commands to finish
                ' before LastDynError is read.
                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    UpdateInfo1Text("Zero complete ...")
                Else
                    UpdateInfo1Text("Zero error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "ZeroSpeed", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Zero error ... '" & ex.Message & "'")

            End Try

        End If

        ' Reached on every path, including a refused guard and a caught exception, so the controls
        ' are always enabled again.
        SetButtonEnable(True)

    End Sub

    Private Sub btnZeroTorque_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZeroTorque.Click

        SetButtonEnable(False)

        ' zero torque channels

        If CommonData.LastDynHasPower = False Or Math.Abs(CommonData.LastDynTorque) > 20 Then
            ' Torque is in foot-pounds, since tmrUpdate reads TorqueUnitsFootPounds. For example,
            ' 25 ft-lb exceeds the 20 limit and the zero is refused.
            UpdateInfo1Text("Dyn problem or torque is too high!")

        Else
            UpdateInfo1Text("Performing analog torque zero ...")

            Try
                WaitForCommandsComplete(20)
                ' perform analog torque cal
                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR
                ' The three torque-related channels are zeroed one after another, within the same
                ' error window.
                CommonData.MyDyn.CalZero(Dyn.DynSignal.DeviceSpecific1)
                CommonData.MyDyn.CalZero(Dyn.DynSignal.ForwardTorque)
                CommonData.MyDyn.CalZero(Dyn.DynSignal.ReverseTorque)

                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    UpdateInfo1Text("Zero complete ...")
                Else
                    UpdateInfo1Text("Zero error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "ZeroTorque", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Zero error ... '" & ex.Message & "'")

            End Try

        End If

        SetButtonEnable(True)

    End Sub

    Private Sub btnZeroWeight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZeroWeight.Click

        SetButtonEnable(False)

        ' Weight is in pounds, since tmrUpdate reads WeightUnitsPounds. The zero is allowed only
        ' while the measured load is within ±200 lb.
        If CommonData.LastDynHasPower = False Or Math.Abs(CommonData.LastDynWeight) > 200 Then
            UpdateInfo1Text("Dyn problem or weight is too high!")

        Else
            UpdateInfo1Text("Performing analog weight zero ...")

            Try
                WaitForCommandsComplete(20)
                ' perform analog weight cal
                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR

                ' Only AxleWeight is zeroed here. The span routine also sets AxleWeightUnits.
                CommonData.MyDyn.CalZero(Dyn.DynSignal.AxleWeight)

                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    UpdateInfo1Text("Zero complete ...")
                Else
                    UpdateInfo1Text("Zero error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "ZeroWeight", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Zero error ... '" & ex.Message & "'")

            End Try

        End If

        SetButtonEnable(True)

    End Sub

    Private Sub btnSpanWeight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpanWeight.Click

        SetButtonEnable(False)

        ' The loop body runs once. Exit While serves as an early exit for each failed check, and
        ' the Exit While after the Try ends the single pass.
        While 1
            If Not CommonData.LastDynHasPower Then
                UpdateInfo1Text("Dyn problem!")
                Exit While
            End If

            If CommonData.LastDynLiftState <> Dyn.LiftState.Up Then
                UpdateInfo1Text("Dyn lift is not up!")
                Exit While
            End If
            ' The target must be between 1000 and 9000 and within 1500 of the measured weight. For
            ' example, a target of 5000 with 4200 measured gives a difference of 800, which
            ' passes, while 3000 measured gives 2000 and is refused.
            If CommonData.LastUserTargetWeight < 1000 Then
                UpdateInfo1Text("Target weight is too low!")
                Exit While
            End If
            If CommonData.LastUserTargetWeight > 9000 Then
                UpdateInfo1Text("Target weight is too high!")
                Exit While
            End If
            If Math.Abs(CommonData.LastUserTargetWeight - CommonData.LastDynWeight) > 1500 Then
                UpdateInfo1Text("Target weight vs. measured weight difference is too large!")
                Exit While
            End If

            Try
                UpdateInfo1Text("Spanning the dyn weight channel ...")
                ' The span sent is half the target. For example, a target of 5000 gives 2500.0.
                CommonData.LastAxleWeightSpanValue = CommonData.LastUserTargetWeight / 2

                ' Writes the units value and the span at Alert level, so they appear in the log
                ' whenever a span is attempted.
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "SpanWeight", "Units:" & CommonData.LastAxleWeightUnitsValue.ToString("0.0") & " Span:" & CommonData.LastAxleWeightSpanValue.ToString("0.0"))

                WaitForCommandsComplete(20)
                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR

                ' The units span is sent before the weight span. The units value is taken from
                ' CommonData as it is and is not computed here.
                CommonData.MyDyn.CalSpan(Dyn.DynSignal.AxleWeightUnits, CommonData.LastAxleWeightUnitsValue)
                CommonData.MyDyn.CalSpan(Dyn.DynSignal.AxleWeight, CommonData.LastAxleWeightSpanValue)

                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    ' this should be run automatically, but it doesnot seem to be running and cannot seem to find the problem ???
                    CommonData.MyDyn.RefreshProperies()
                    ' Waits again so the property refresh can complete before "Span complete" is
                    ' shown.
                    WaitForCommandsComplete(50)

                    UpdateInfo1Text("Span complete ...")
                Else
                    UpdateInfo1Text("Span error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "SpanWeight", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Span error ... '" & ex.Message & "'")

            End Try

            Exit While
        End While

        SetButtonEnable(True)

    End Sub

    Private Sub btnLiftUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLiftUp.Click

        SetButtonEnable(False)

        ' Only power is checked before the lift is commanded. Speed and load are not tested here.
        If CommonData.LastDynHasPower = False Then
            UpdateInfo1Text("Dyn problem!")

        Else
            UpdateInfo1Text("Commanding lift up ...")

            Try
                WaitForCommandsComplete(20)

                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR
                ' Commands the lift for all axles at once.
                CommonData.MyDyn.SetLift(Dyn.LiftState.Up, Dyn.Axle.All)

                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    UpdateInfo1Text("Command complete ...")
                Else
                    UpdateInfo1Text("Command error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "LiftUp", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Command error ... '" & ex.Message & "'")

            End Try

        End If

        SetButtonEnable(True)

    End Sub

    Private Sub btnLiftDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLiftDown.Click

        SetButtonEnable(False)

        If CommonData.LastDynHasPower = False Then
            UpdateInfo1Text("Dyn problem!")

        Else
            UpdateInfo1Text("Commanding lift down ...")

            Try
                WaitForCommandsComplete(20)

                CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR
                CommonData.MyDyn.SetLift(Dyn.LiftState.Down, Dyn.Axle.All)

                WaitForCommandsComplete(50)

                If CommonData.MyDyn.LastDynError = Dyn.DynErrors.ERROR_NO_ERROR Then
                    UpdateInfo1Text("Command complete ...")
                Else
                    UpdateInfo1Text("Command error ... " & CommonData.MyDyn.LastDynError.ToString)
                End If

            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "LiftDown", "ex:'" & ex.Message & "'")
                UpdateInfo1Text("Command error ... '" & ex.Message & "'")

            End Try

        End If

        SetButtonEnable(True)

    End Sub

    ''' <summary>
    ''' Polls CurrentCommandQueueCount every 100 ms, up to iCount times. It returns 0 once the count
    ''' is zero or less and -1 if it never drains. With iCount at zero or below it returns -1
    ''' without polling. Application.DoEvents lets timer ticks run during the wait, so CommonData
    ''' keeps updating while the controls stay disabled.
    ''' </summary>
    Private Function WaitForCommandsComplete(Optional ByVal iCount As Integer = 50) As Integer
        WaitForCommandsComplete = -1

        While iCount > 0
            If CommonData.MyDyn.CurrentCommandQueueCount <= 0 Then
                Return 0

            Else
                Threading.Thread.Sleep(100)
                Application.DoEvents()

            End If

            iCount -= 1
        End While

        Return WaitForCommandsComplete

    End Function

    Private Sub txtTargetWeightData_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTargetWeightData.KeyPress

        Dim iTmpInt As Integer
        Dim sKeyBuffer As String

        ' Backspace is passed through untouched so digits can be deleted. The TextChanged handler
        ' then records the shortened value.
        If (e.KeyChar = ChrW(Keys.Back)) Then
            ' allow text editing
            Exit Sub

        End If

        Try

            ' The candidate text is the current text with the key appended at the end, regardless
            ' of caret position.
            sKeyBuffer = txtTargetWeightData.Text & e.KeyChar

            ' A key is accepted only if the candidate still parses as an Integer. For example,
            ' "12" plus "3" stores 123, while "12" plus "a", a leading "-", or a value beyond the
            ' Integer range fails and the key is swallowed.
            If Integer.TryParse(sKeyBuffer, iTmpInt) Then
                CommonData.LastUserTargetWeight = iTmpInt
                Exit Sub

            End If

        Catch ex As Exception

        End Try

        ' set handled ... passing nothing
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Keeps LastUserTargetWeight in step with edits that the KeyPress filter does not see, such as
    ''' backspace or paste. If the text becomes empty or unparsable, the previous value is kept.
    ''' </summary>
    Private Sub txtTargetWeightData_Change(sender As Object, e As System.EventArgs) Handles txtTargetWeightData.TextChanged

        Dim iTmpInt As Integer
        Dim sKeyBuffer As String

        Try
            sKeyBuffer = txtTargetWeightData.Text

            If Integer.TryParse(sKeyBuffer, iTmpInt) Then
                CommonData.LastUserTargetWeight = iTmpInt
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SetButtonEnable(ByVal bState As Boolean)

        btnZeroSpeed.Enabled = bState
        btnZeroTorque.Enabled = bState
        btnZeroWeight.Enabled = bState
        btnSpanWeight.Enabled = bState
        btnLiftUp.Enabled = bState
        btnLiftDown.Enabled = bState
        btnExit.Enabled = bState
        ' The target box is disabled too, so the target cannot change while a command or span is
        ' running.
        txtTargetWeightData.Enabled = bState

    End Sub

    Private Sub UpdateInfo1Text(ByVal sText As String)

        Dim iVisibleItems As Integer
        Dim bSetIndex As Boolean

        If sText.Length > 0 Then
            ' Only non-empty messages are logged, at Critical level.
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "Info1", sText)
        End If

        lblInfo1.Text = sText

        bSetIndex = False

        ' The Double quotient is rounded into an Integer. For example, a height of 130 with items
        ' 13 high gives 10 visible rows.
        iVisibleItems = lstMessages.ClientSize.Height / lstMessages.ItemHeight

        ' if items < items that will fit in list box
        If lstMessages.Items.Count < iVisibleItems Then
            ' then set to show last item
            bSetIndex = True

        End If

        If bSetIndex = False Then
            ' if the list is scrolled to the bottom
            '   then keep the scroll bar at the bottom 
            If lstMessages.TopIndex >= (lstMessages.Items.Count - iVisibleItems) Then
                bSetIndex = True

            End If
        End If

        lstMessages.Items.Add(lblInfo1.Text)

        If bSetIndex Then
            lstMessages.TopIndex = lstMessages.Items.Count - 1
        End If

    End Sub

    Private Sub tmrUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUpdate.Tick

        ' Initialised on the first tick, so the property read in that tick depends on the com port
        ' label being empty.
        Static dtLastMiscDataUpdateTime As Date = Date.Now

        Dim bDynHasPower As Boolean
        Dim bDynIsReady As Boolean
        Dim iDynLiftState As Dyn.LiftState
        Dim dtDynDataUpdate As Date
        Dim dDynSpeed As Double
        Dim dDynTorque As Double
        Dim dDynWeight As Double

        ' The timer is stopped for the duration of the handler and restarted at the end, so ticks
        ' never overlap while the dyn is being read.
        tmrUpdate.Stop()

        UpdateCurrentDateTime()

        lblDate.Text = CommonData.sCurrentDate
        lblTime.Text = CommonData.sCurrentTime

        ' If MyDyn is Nothing, the locals keep their defaults of False, zero and an empty Date,
        ' and those defaults are published below.
        If Not IsNothing(CommonData.MyDyn) Then
            bDynHasPower = CommonData.MyDyn.HasPower
            bDynIsReady = CommonData.MyDyn.IsReady
            iDynLiftState = CommonData.MyDyn.Lift(Dyn.Axle.All)
            dtDynDataUpdate = Date.Now

            dDynSpeed = CommonData.MyDyn.Speed(Global.QUARENO.Elledor.Data.UnitConversion.Speed.SpeedUnits.SpeedUnitsMph)
            dDynTorque = CommonData.MyDyn.Torque(Global.QUARENO.Elledor.Data.UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds)
            dDynWeight = CommonData.MyDyn.DAXWeight(Global.QUARENO.Elledor.Data.UnitConversion.Weight.WeightUnits.WeightUnitsPounds)
        End If

        ' Transitions are detected by comparing the new readings with the CommonData values from
        ' the previous tick, before those values are overwritten further down.
        If bDynHasPower <> CommonData.LastDynHasPower Then
            If bDynHasPower = False Then
                UpdateInfo1Text("Dyn Has Power changed from True to False")
            Else
                UpdateInfo1Text("Dyn Has Power changed from False to True")
            End If
        End If

        If bDynIsReady <> CommonData.LastDynIsReady Then
            If bDynIsReady = False Then
                UpdateInfo1Text("Dyn Is Ready changed from True to False")
            Else
                UpdateInfo1Text("Dyn Is Ready changed from False to True")
            End If
        End If

        Select Case iDynLiftState
            Case Dyn.LiftState.Down
                lblLiftData.Text = "Down"

            Case Dyn.LiftState.Up
                lblLiftData.Text = "Up"

            Case Else
                lblLiftData.Text = "?"

        End Select

        ' update common variables for other processes to use
        CommonData.LastDynHasPower = bDynHasPower
        CommonData.LastDynIsReady = bDynIsReady
        CommonData.LastDynLiftState = iDynLiftState
        CommonData.LastDynDataUpdate = dtDynDataUpdate

        CommonData.LastDynSpeed = dDynSpeed
        CommonData.LastDynTorque = dDynTorque
        CommonData.LastDynWeight = dDynWeight

        lblDynDataUpdateTimeData.Text = "Last dyn data update ... " & CommonData.LastDynDataUpdate.ToString("yyyy-MM-dd HH:mm:ss.ff")

        lblHasPowerData.Text = CommonData.LastDynHasPower.ToString
        lblIsReadyData.Text = CommonData.LastDynIsReady.ToString

        ' The formats pad with zeros. For example, speed 7.5 shows "007.5" and weight 4200.4 shows
        ' "04200".
        lblSpeedData.Text = CommonData.LastDynSpeed.ToString("000.0")
        lblTorqueData.Text = CommonData.LastDynTorque.ToString("000.00")
        lblWeightData.Text = CommonData.LastDynWeight.ToString("00000")

        ' Properties are read at most about every 5 seconds, or on any tick while the com port
        ' label is empty.
        If Date.Now.Subtract(dtLastMiscDataUpdateTime).TotalMilliseconds > 5000 Or lblComPortData.Text = "" Then
            ' only update every 5 seconds ....
            ' update dyn properties in variable for use by other routines
            CommonData.LastDynProperties = CommonData.MyDyn.Properties

            For Each curProp As Dyn.Property In CommonData.LastDynProperties

                ' Property names are matched case-insensitively by upper-casing both sides.
                If curProp.Name.ToUpper = "CommPort".ToUpper Then
                    lblComPortData.Text = curProp.Value.ToString
                End If
                If curProp.Name.ToUpper = "Version".ToUpper Then
                End If

            Next

            dtLastMiscDataUpdateTime = Date.Now
        End If

        tmrUpdate.Start()

    End Sub

    Private Sub tmrProcess_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrProcess.Tick

        ' All three statics are set on the first tick and persist between ticks.
        ' dtNoDynDataLastTime is never reset here, so the count shown is seconds since the first
        ' tick, not since power was lost.
        Static dNoDynDataTime As Double = 0
        Static dtNoDynDataLastTime As Date = Date.Now
        Static dtLastProcessTime As Date = Date.Now

        Dim dtThisTime As Date = Date.Now
        Dim tsSpan As System.TimeSpan

        tmrProcess.Stop()

        If CommonData.LastDynHasPower = False Then
            tsSpan = dtThisTime.Subtract(dtLastProcessTime)
            ' While the dyn has no power, a message is written about every 5 seconds. For example,
            ' with power never present, messages show roughly (5), (10), (15) and so on.
            If tsSpan.TotalMilliseconds >= 5000 Then
                dNoDynDataTime = dtThisTime.Subtract(dtNoDynDataLastTime).TotalSeconds
                dtLastProcessTime = dtThisTime

                UpdateInfo1Text("Waiting for dyn Has Power ... (" & dNoDynDataTime.ToString("0") & ")")
            End If
        End If

        tmrProcess.Start()

    End Sub

End Class
