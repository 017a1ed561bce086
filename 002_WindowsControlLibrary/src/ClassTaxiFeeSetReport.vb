''' <summary>
''' Holds a TaxiFeeSet row including its sn and centersn keys, and converts to the key-less
''' ClassTaxiFeeSet.
''' </summary>
Public Class ClassTaxiFeeSetReport
    Public Property sn As Integer
    Public Property centersn As Integer
    Public Property dayStartPrice As Decimal
    Public Property dayPrice As Decimal
    Public Property dayGBPrice As Decimal
    Public Property nightStartPrice As Decimal
    Public Property nightPrice As Decimal
    Public Property nightStartTime As String = ""
    Public Property nightEndTime As String = ""
    Public Property startDistance As Decimal
    Public Property distance As Decimal

    ''' <summary>
    ''' Copies every fare field but drops sn and centersn. The night time strings are shared
    ''' references, which is harmless because strings are immutable.
    ''' </summary>
    Public Function ToTaxiFeeSet() As ClassTaxiFeeSet
        Return New ClassTaxiFeeSet With {.dayStartPrice = dayStartPrice, .dayPrice = dayPrice, .dayGBPrice = dayGBPrice, .nightStartPrice = nightStartPrice,
            .nightPrice = nightPrice, .nightStartTime = nightStartTime, .nightEndTime = nightEndTime, .startDistance = startDistance, .distance = distance}
    End Function
End Class
