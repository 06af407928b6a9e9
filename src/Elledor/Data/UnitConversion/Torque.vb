' Converts torque between newton-metres and foot-pounds by going through newton-metres: ToStandard
' scales the input to N·m and FromStandard scales N·m to the target unit, both with zero offset.
' For example 100 ft-lb becomes 100 × 1.355817952 = 135.5817952 N·m, and 135.5817952 × 0.737562147
' ≈ 100 ft-lb on the way back.
Namespace Elledor.Data.UnitConversion
Public Class Torque
    Public Enum TorqueUnits
        TorqueUnitsMeterNewtons
        TorqueUnitsFootPounds
    End Enum

    Public Shared Function Convert( _
       ByVal Value As Double, _
       ByVal SrcUnits As TorqueUnits, _
       ByVal DstUnits As TorqueUnits _
    ) As Double
        Value = ToStandard(Value, SrcUnits)
        Value = FromStandard(Value, DstUnits)
        Return Value
    End Function

    Private Shared Function ToStandard( _
       ByVal Value As Double, _
       ByVal SrcUnits As TorqueUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        ' An unlisted unit leaves Ratio and Offset at zero, so the conversion yields 0 instead of
        ' raising an error.
        Select Case SrcUnits
            Case TorqueUnits.TorqueUnitsMeterNewtons
                Ratio = 1
                Offset = 0
            Case TorqueUnits.TorqueUnitsFootPounds
                Ratio = 1.355817952
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

    Private Shared Function FromStandard( _
       ByVal Value As Double, _
       ByVal DstUnits As TorqueUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case DstUnits
            Case TorqueUnits.TorqueUnitsMeterNewtons
                Ratio = 1
                Offset = 0
            Case TorqueUnits.TorqueUnitsFootPounds
                Ratio = 0.737562147
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

End Class
End Namespace
