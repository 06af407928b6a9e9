' Converts speed between km/h and mph by going through km/h: ToStandard scales the input to km/h
' and FromStandard scales km/h to the requested unit, with all offsets zero. A same-unit
' conversion multiplies by 1 twice and returns the input unchanged, while 60 mph becomes 60 ×
' 1.609344 = 96.56064 km/h.
Namespace Elledor.Data.UnitConversion
Public Class Speed
    Public Enum SpeedUnits
        SpeedUnitsKph
        SpeedUnitsMph
    End Enum

    Public Shared Function Convert( _
       ByVal Value As Double, _
       ByVal SrcUnits As SpeedUnits, _
       ByVal DstUnits As SpeedUnits _
    ) As Double
        Value = ToStandard(Value, SrcUnits)
        Value = FromStandard(Value, DstUnits)
        Return Value
    End Function

    Private Shared Function ToStandard( _
       ByVal Value As Double, _
       ByVal SrcUnits As SpeedUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case SrcUnits
            Case SpeedUnits.SpeedUnitsKph
                Ratio = 1
                Offset = 0
            Case SpeedUnits.SpeedUnitsMph
                Ratio = 1.609344
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

    Private Shared Function FromStandard( _
       ByVal Value As Double, _
       ByVal DstUnits As SpeedUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case DstUnits
            Case SpeedUnits.SpeedUnitsKph
                Ratio = 1
                Offset = 0
            Case SpeedUnits.SpeedUnitsMph
                ' This is a rounded inverse of 1.609344, so a mph round trip comes out slightly
                ' low: 96.56064 × 0.62137 ≈ 59.9999 rather than 60.
                Ratio = 0.62137
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

End Class
End Namespace
