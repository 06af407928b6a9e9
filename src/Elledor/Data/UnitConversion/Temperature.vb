' Converts temperatures among Celsius, Fahrenheit, Kelvin and Rankine by passing through Celsius:
' ConvertTemperature calls ToStandard, which applies value × Ratio + Offset to reach Celsius, then
' FromStandard, which applies a second ratio and offset to reach the target scale. Unlike the
' other converters here, the offsets are non-zero and are added after scaling, so the
' multiply-then-add order matters.
Namespace Elledor.Data.UnitConversion
Public Class Temperature
    Public Enum TemperatureUnits
        TemperatureUnitsCelsius
        TemperatureUnitsFahrenheit
        TemperatureUnitsKelvin
        TemperatureUnitsRankine
    End Enum

    Public Shared Function ConvertTemperature( _
       ByVal Value As Double, _
       ByVal SrcUnits As TemperatureUnits, _
       ByVal DstUnits As TemperatureUnits _
    ) As Double
        Value = ToStandard(Value, SrcUnits)
        Value = FromStandard(Value, DstUnits)
        Return Value
    End Function

    Private Shared Function ToStandard( _
       ByVal Value As Double, _
       ByVal SrcUnits As TemperatureUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case SrcUnits
            Case TemperatureUnits.TemperatureUnitsCelsius
                Ratio = 1
                Offset = 0
            ' 212 °F × 5/9 = 117.78, minus 17.78 gives 100 °C; Rankine works the same way, 491.67
            ' × 5/9 − 273.15 = 0 °C.
            Case TemperatureUnits.TemperatureUnitsFahrenheit
                Ratio = 0.5555555555555556
                Offset = -17.77777777777778
            Case TemperatureUnits.TemperatureUnitsKelvin
                Ratio = 1
                Offset = -273.15
            Case TemperatureUnits.TemperatureUnitsRankine
                Ratio = 0.5555555555555556
                Offset = -273.15
        End Select

        Return Value * Ratio + Offset
    End Function

    Private Shared Function FromStandard( _
       ByVal Value As Double, _
       ByVal DstUnits As TemperatureUnits _
    ) As Double
        Dim Offset As Double
        Dim Ratio As Double

        Select Case DstUnits
            Case TemperatureUnits.TemperatureUnitsCelsius
                Ratio = 1
                Offset = 0
            Case TemperatureUnits.TemperatureUnitsFahrenheit
                Ratio = 1.8
                Offset = 32
            Case TemperatureUnits.TemperatureUnitsKelvin
                Ratio = 1
                Offset = 273.15
            Case TemperatureUnits.TemperatureUnitsRankine
                ' Rankine uses Fahrenheit-sized degrees counted from absolute zero: 100 °C × 1.8 +
                ' 491.67 = 671.67 °R.
                Ratio = 1.8
                Offset = 491.67
        End Select

        Return Value * Ratio + Offset
    End Function

End Class
End Namespace
