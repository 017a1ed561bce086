' Maps each OSD overlay option property to one bit of a 16-bit value by reflection, using the same
' scheme as ClassGBVideoAlert. Each bit index comes from the EnumGBVideoOSDCascadeLabelSet member
' named like the property, and Enum.Parse throws if no member has that name.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVideoOSDLabelSet
    ''' <summary>
    ''' 2byte
    ''' </summary>
    Public Function ToShort() As Int16
        Dim result As Int16
        For Each ele As Reflection.PropertyInfo In Me.GetType.GetProperties()
            If ele.PropertyType = GetType(EnumGBIsBitAlert) Then
                Dim i As Byte = CByte([Enum].Parse(GetType(EnumGBVideoOSDCascadeLabelSet), ele.Name))
                Dim b As EnumGBIsBitAlert = CType(ele.GetValue(Me, Nothing), Byte)
                ' 2 ^ i * b is a Double that is added into an Int16. With the flags at bits 0 and
                ' 2 set, the result is 1 + 4 = 5.
                result += 2 ^ i * b
            End If
        Next
        Return result
    End Function

    Public Sub FromShort(ByVal result As Int16)

        For Each ele As Reflection.PropertyInfo In Me.GetType.GetProperties()
            If ele.PropertyType = GetType(EnumGBIsBitAlert) Then
                Dim i As Byte = CByte([Enum].Parse(GetType(EnumGBVideoOSDCascadeLabelSet), ele.Name))
                ' Bit i of the input sets the property to 0 or 1. Input bits with no matching
                ' property are ignored.
                Dim m As EnumGBIsBitAlert = CType((result >> i) And &H1, EnumGBIsBitAlert)
                ele.SetValue(Me, m, Nothing)
            End If
        Next

    End Sub


    Public Property 日期和时间 As EnumGBIsBitAlert

    Public Property 车牌号码 As EnumGBIsBitAlert

    Public Property 逻辑通道号 As EnumGBIsBitAlert

    Public Property 经纬度 As EnumGBIsBitAlert

    Public Property 行驶记录速度 As EnumGBIsBitAlert

    Public Property 卫星定位速度 As EnumGBIsBitAlert

    Public Property 连续驾驶时间 As EnumGBIsBitAlert


End Class

End Namespace
