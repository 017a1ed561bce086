' Maps each video alert flag property to one bit of a 32-bit word by reflection, so a new property
' of type EnumGBIsBitAlert adds a bit with no other code change. The bit index comes from the
' EnumGBVideoAlert member whose name equals the property name.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVideoAlert
    ''' <summary>
    ''' 4byte
    ''' </summary>
    Public Function ToBytes() As Byte()
        Return ConvertInt32ToArray(ToInt32())
    End Function

    Public Function ToInt32() As Int32
        Dim result As Int32
        ' Enum.Parse throws if a property of this type has no EnumGBVideoAlert member with the
        ' same name. A property whose member value is 3 and whose flag is 1 adds 2 ^ 3 = 8.
        For Each ele As Reflection.PropertyInfo In Me.GetType.GetProperties()
            If ele.PropertyType = GetType(EnumGBIsBitAlert) Then
                Dim i As Byte = CByte([Enum].Parse(GetType(EnumGBVideoAlert), ele.Name))
                Dim b As EnumGBIsBitAlert = CType(ele.GetValue(Me, Nothing), Byte)
                result += 2 ^ i * b
            End If
        Next
        Return result
    End Function

    Public Sub FromInt32(ByVal result As Int32)

        For Each ele As Reflection.PropertyInfo In Me.GetType.GetProperties()
            If ele.PropertyType = GetType(EnumGBIsBitAlert) Then
                Dim i As Byte = CByte([Enum].Parse(GetType(EnumGBVideoAlert), ele.Name))
                ' Each property takes bit i of the input on its own, so the order in which
                ' properties are enumerated does not matter.
                Dim m As EnumGBIsBitAlert = CType((result >> i) And &H1, EnumGBIsBitAlert)
                ele.SetValue(Me, m, Nothing)
            End If
        Next

    End Sub

    Public Property 特殊报警录像达到存储阈值报警 As EnumGBIsBitAlert

    Public Property 异常驾驶行为报警 As EnumGBIsBitAlert

    Public Property 客车超员报警 As EnumGBIsBitAlert

    Public Property 其它视频设备故障报警 As EnumGBIsBitAlert

    Public Property 存储单元故障报警 As EnumGBIsBitAlert


    Public Property 视频信号遮挡报警 As EnumGBIsBitAlert

    Public Property 视频信号丢失报警 As EnumGBIsBitAlert


End Class

End Namespace
