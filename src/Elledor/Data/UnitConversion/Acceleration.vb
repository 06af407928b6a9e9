Namespace Elledor.Data.UnitConversion
    ''' <summary>
    ''' Convert acceleration from one units to another
    ''' </summary>
    Public Class Acceleration
        ''' <summary>
        ''' Valid acceleration units for this class
        ''' </summary>
        Public Enum AccelerationUnits
            ' ReSharper disable InconsistentNaming
            AccelerationUnitsKPHpS
            AccelerationUnitsMPHpS
            ' ReSharper restore InconsistentNaming
        End Enum
        ''' <summary>
        ''' Given a number in the source units, return the number in the destination units
        ''' </summary>
        ''' <param name="Value">Acceleration value to convert</param>
        ''' <param name="SrcUnits">Units to convert from</param>
        ''' <param name="DstUnits">Units to convert to</param>
        ''' <returns>Value in destination units</returns>

        Public Shared Function Convert(ByVal Value As Double, ByVal SrcUnits As AccelerationUnits, ByVal DstUnits As AccelerationUnits) As Double
            ' Values go through km/h per second as the common unit: 10 mph/s becomes 16.09344 then
            ' stays 16.09344 for KPHpS.
            Value = ToStandard(Value, SrcUnits)
            Value = FromStandard(Value, DstUnits)
            Return (Value)
        End Function
        Private Shared Function ToStandard(ByVal Value As Double, ByVal SrcUnits As AccelerationUnits) As Double
            Dim Scale As Double
            Dim Offset As Double
            ' A value outside the enum leaves Scale at 0, so the result is 0 rather than an error.
            Select Case SrcUnits
                Case AccelerationUnits.AccelerationUnitsKPHpS
                    Scale = 1.0
                    Offset = 0
                Case AccelerationUnits.AccelerationUnitsMPHpS
                    Scale = 1.609344
                    Offset = 0
            End Select
            Return (Value * Scale + Offset)
        End Function
        Private Shared Function FromStandard(ByVal Value As Double, ByVal DstUnits As AccelerationUnits) As Double
            Dim Scale As Double
            Dim Offset As Double
            Select Case DstUnits
                Case AccelerationUnits.AccelerationUnitsKPHpS
                    Scale = 1.0
                    Offset = 0.0
                Case AccelerationUnits.AccelerationUnitsMPHpS
                    ' 0.62137 is a rounded reciprocal of 1.609344, so a round trip is not exact:
                    ' 10 mph/s to KPHpS and back gives about 9.99998.
                    Scale = 0.62137
                    Offset = 0.0
            End Select
            Return (Value * Scale + Offset)
        End Function


    End Class
End Namespace
