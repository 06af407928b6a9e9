' Converts a length between meters, feet and inches by going through meters: Convert calls
' ToStandard to turn the source value into meters, then FromStandard to turn meters into the
' target unit, so each unit needs only one factor in each direction. Every offset is zero, so the
' result is a plain product; for example 12 inches becomes 12 × 0.0254 = 0.3048 m, then 0.3048 ×
' 3.280839895013 ≈ 1 foot.
Namespace Elledor.Data.UnitConversion
Public Class Length
    Public Enum LengthUnits
        LengthUnitsMeters
        LengthUnitsFeet
        LengthUnitsInches
    End Enum

    Public Shared Function Convert( _
       ByVal Value As Double, _
       ByVal SrcUnits As LengthUnits, _
       ByVal DstUnits As LengthUnits _
    ) As Double
        Value = ToStandard(Value, SrcUnits)
        Value = FromStandard(Value, DstUnits)
        Return Value
    End Function

    Private Shared Function ToStandard( _
       ByVal Value As Double, _
       ByVal SrcUnits As LengthUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        ' A unit value not listed here leaves Ratio and Offset at their default of zero, so the
        ' result is 0.
        Select Case SrcUnits
            Case LengthUnits.LengthUnitsMeters
                Ratio = 1
                Offset = 0
            Case LengthUnits.LengthUnitsFeet
                Ratio = 0.3048
                Offset = 0
            Case LengthUnits.LengthUnitsInches
                Ratio = 0.0254
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

    Private Shared Function FromStandard( _
       ByVal Value As Double, _
       ByVal DstUnits As LengthUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case DstUnits
            Case LengthUnits.LengthUnitsMeters
                Ratio = 1
                Offset = 0
            Case LengthUnits.LengthUnitsFeet
                Ratio = 3.280839895013
                Offset = 0
            Case LengthUnits.LengthUnitsInches
                Ratio = 39.37008
                Offset = 0
        End Select

        Return Value * Ratio + Offset
    End Function

End Class
End Namespace
