' Converts power between kilowatts and horsepower by passing through kilowatts: ToStandard scales
' the source value to kW and FromStandard scales kW to the target unit, with every offset zero.
' For example 10 hp becomes 10 × 0.746 = 7.46 kW, and converting back gives 7.46 × 1.340482574 ≈
' 10 hp.
Namespace Elledor.Data.UnitConversion
Public Class Power
    Public Enum PowerUnits
        PowerUnitsKiloWatt
        PowerUnitsHorsePower
    End Enum

    Public Shared Function Convert( _
       ByVal Value As Double, _
       ByVal SrcUnits As PowerUnits, _
       ByVal DstUnits As PowerUnits _
    ) As Double
        Value = ToStandard(Value, SrcUnits)
        Value = FromStandard(Value, DstUnits)
        Return Value
    End Function

    Private Shared Function ToStandard( _
       ByVal Value As Double, _
       ByVal SrcUnits As PowerUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case SrcUnits
            Case PowerUnits.PowerUnitsKiloWatt
                Ratio = 1
                Offset = 0
            Case PowerUnits.PowerUnitsHorsePower
                Ratio = 0.746
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

    Private Shared Function FromStandard( _
       ByVal Value As Double, _
       ByVal DstUnits As PowerUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case DstUnits
            Case PowerUnits.PowerUnitsKiloWatt
                Ratio = 1
                Offset = 0
            Case PowerUnits.PowerUnitsHorsePower
                ' This factor is the reciprocal of 0.746, so a horsepower round trip returns the
                ' starting value to within rounding.
                Ratio = 1.340482574
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

End Class
End Namespace
