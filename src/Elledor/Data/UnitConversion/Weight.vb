' Converts weight between pounds and kilograms using one table of kilograms per unit: Convert
' multiplies by the source factor and divides by the destination factor, so 10 lb gives 10 ×
' 0.453592 ÷ 1 = 4.53592 kg and 1 kg gives 1 ÷ 0.453592 ≈ 2.2046 lb.
Namespace Elledor.Data.UnitConversion
Public Class Weight
    Public Enum WeightUnits
        WeightUnitsPounds
        WeightUnitsKilograms
    End Enum

    Public Shared Function Convert(ByVal Value As Double, ByVal SrcUnits As WeightUnits, _
            ByVal DstUnits As WeightUnits) As Double

        Return Value * FactorToStandard(SrcUnits) / FactorToStandard(DstUnits)
    End Function

    Private Shared Function FactorToStandard(ByVal SrcUnits As WeightUnits) As Double
        Select Case (SrcUnits)
            Case WeightUnits.WeightUnitsKilograms
                Return (1.0#)
            Case WeightUnits.WeightUnitsPounds
                Return (0.453592) '' KG / Libra
        End Select
    End Function
End Class
End Namespace
