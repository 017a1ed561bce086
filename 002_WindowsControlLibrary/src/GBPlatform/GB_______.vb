Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace GBPlatform


#Region "睡眠唤醒方式"
    ''' <summary>
    ''' Each EnumGBIsBitAlert property maps to one bit, at the value of the EnumGBSleepWakeupMode
    ''' member with the same name. Renaming a property, or adding one with no matching member, makes
    ''' Enum.Parse throw.
    ''' </summary>
    Public Class ClassGBVideoSleepWakeupMode


        ' Methods
        Public Function ToBytes() As Byte()
            ' New Byte(0) sets an upper bound of 0, so the returned array has exactly one element
            ' whatever the properties hold.
            Dim gBVideoSleepWakeupModes As Byte() = New Byte(0) {}
            ' The value comes from ToByte, so any exception raised there also surfaces here, such
            ' as a name missing from the enum or a sum over 255.
            gBVideoSleepWakeupModes(0) = Me.ToByte
            Return gBVideoSleepWakeupModes
        End Function

        ''' <summary>
        ''' Sums 2 to the power of each position times the property value, so values must be 0 or 1.
        ''' A total over 255 throws on the conversion to Byte. Bits 0 and 2 set give 5.
        ''' </summary>
        Public Function ToByte() As Byte
            ' The sum builds up in an Integer so it cannot overflow while adding; the narrowing to
            ' Byte happens only on return.
            Dim num2 As Integer = 0
            ' GetProperties gives no fixed order, which does not matter here because the bits are
            ' added rather than appended. Properties of any other type are skipped by the check
            ' below.
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    ' Enum.Parse matches the property name exactly, case included, and the
                    ' member's numeric value becomes the bit position. A member value above 255
                    ' would fail the conversion to Byte.
                    Dim sleepWakeupMode As Byte = CType(System.Enum.Parse(GetType(EnumGBSleepWakeupMode), propertyInfo.Name), Byte)
                    Dim alert As EnumGBIsBitAlert = propertyInfo.GetValue(Me, Nothing)
                    ' Math.Pow works in Double and CInt rounds the product back. For position 2 a
                    ' value of 1 adds 4, and a value of 0 adds nothing.
                    num2 = (num2 + CInt((System.Math.Pow(2.0, CDbl(sleepWakeupMode)) * (alert))))
                End If
            Next
            Return num2
        End Function

        ''' <summary>
        ''' Only the low three bits of each position select the bit read, so positions must stay 0
        ''' to 7 for a value to round-trip through ToByte.
        ''' </summary>
        Public Sub FromByte(ByVal result As Byte)
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    Dim sleepWakeupMode As Byte = CType(System.Enum.Parse(GetType(EnumGBSleepWakeupMode), propertyInfo.Name), Byte)
                    ' The shift brings the wanted bit down to position 0 and the mask keeps it
                    ' alone, so each property ends up 0 or 1. For 5, the properties at positions 0
                    ' and 2 get 1 and the rest get 0.
                    Dim alert As EnumGBIsBitAlert = CType(((result >> (sleepWakeupMode And 7)) And 1), EnumGBIsBitAlert)
                    ' Every matching property is overwritten, so FromByte replaces the whole
                    ' previous state rather than merging bits into it.
                    propertyInfo.SetValue(Me, alert, Nothing)
                End If
            Next
        End Sub


        ' Properties
        Public Property 手动唤醒 As EnumGBIsBitAlert
            Get
                Return Me.手动唤醒Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.手动唤醒Value = value
            End Set
        End Property

        Public Property 定时唤醒 As EnumGBIsBitAlert
            Get
                Return Me.定时唤醒Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.定时唤醒Value = value
            End Set
        End Property

        Public Property 条件唤醒 As EnumGBIsBitAlert
            Get
                Return Me.条件唤醒Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.条件唤醒Value = value
            End Set
        End Property


        ' Fields
        Private 手动唤醒Value As EnumGBIsBitAlert
        ''' <summary>
        ''' Each backing field starts at 0, the default of EnumGBIsBitAlert, so a new instance
        ''' encodes to 0 until a property is set.
        ''' </summary>
        Private 定时唤醒Value As EnumGBIsBitAlert
        Private 条件唤醒Value As EnumGBIsBitAlert
    End Class
#End Region


#Region "视频唤醒条件类型"
    ''' <summary>
    ''' Same name-driven bit mapping, with positions taken from EnumGBVideoWakeupType.
    ''' </summary>
    Public Class ClassGBVideoWakeupTypeSet


        ' Methods
        Public Function ToBytes() As Byte()
            ' This wraps the single byte from ToByte, so the result is one byte long however many
            ' conditions are set.
            Dim gBVideoWakeupTypeSet As Byte() = New Byte(0) {}
            gBVideoWakeupTypeSet(0) = Me.ToByte
            Return gBVideoWakeupTypeSet
        End Function

        Public Function ToByte() As Byte
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    ' Positions come from EnumGBVideoWakeupType here, so 车辆开门, 碰撞侧翻报警 and 紧急报警
                    ' need matching member names in that enum, not in EnumGBSleepWakeupMode.
                    Dim videoWakeupType As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupType), propertyInfo.Name), Byte)
                    Dim alert As EnumGBIsBitAlert = propertyInfo.GetValue(Me, Nothing)
                    ' A set property adds 2 to the power of its position. Two properties set at
                    ' positions 0 and 1 give 1 + 2 = 3.
                    num2 = (num2 + CInt((System.Math.Pow(2.0, CDbl(videoWakeupType)) * (alert))))
                End If
            Next
            ' Return narrows the Integer to Byte, which throws OverflowException if the weighted
            ' sum exceeds 255.
            Return num2
        End Function

        Public Sub FromByte(ByVal result As Byte)
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    Dim videoWakeupType As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupType), propertyInfo.Name), Byte)
                    ' The position is masked with And 7 before the shift. A member value of 8
                    ' would read bit 0 here, while ToByte would try to add 256, so such a value
                    ' cannot round-trip.
                    Dim alert As EnumGBIsBitAlert = CType(((result >> (videoWakeupType And 7)) And 1), EnumGBIsBitAlert)
                    propertyInfo.SetValue(Me, alert, Nothing)
                End If
            Next
        End Sub


        ' Properties
        Public Property 车辆开门 As EnumGBIsBitAlert
            Get
                Return Me.车辆开门Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.车辆开门Value = value
            End Set
        End Property

        Public Property 碰撞侧翻报警 As EnumGBIsBitAlert
            Get
                Return Me.碰撞侧翻报警Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.碰撞侧翻报警Value = value
            End Set
        End Property

        Public Property 紧急报警 As EnumGBIsBitAlert
            Get
                Return Me.紧急报警Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.紧急报警Value = value
            End Set
        End Property


        ' Fields
        Private 车辆开门Value As EnumGBIsBitAlert
        Private 碰撞侧翻报警Value As EnumGBIsBitAlert
        Private 紧急报警Value As EnumGBIsBitAlert
    End Class
#End Region


#Region "视频唤醒星期设置"
    ''' <summary>
    ''' Same bit mapping, with positions from EnumGBVideoWakeupDay; each day property must match a
    ''' member of that enum by name.
    ''' </summary>
    Public Class ClassGBVideoWakeupDaySet


        ' Methods
        Public Function ToBytes() As Byte()
            ' The result is again a single byte holding all seven day bits.
            Dim gBVideoWakeupDaySet As Byte() = New Byte(0) {}
            gBVideoWakeupDaySet(0) = Me.ToByte
            Return gBVideoWakeupDaySet
        End Function

        Public Function ToByte() As Byte
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    ' Each of the seven day properties needs its own member in
                    ' EnumGBVideoWakeupDay. If two members shared a value, both days would add to
                    ' the same bit and the sum could carry into the next bit.
                    Dim videoWakeupDay As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupDay), propertyInfo.Name), Byte)
                    Dim alert As EnumGBIsBitAlert = propertyInfo.GetValue(Me, Nothing)
                    ' If the days sit at positions 0 to 6, all seven set give 127. A day at
                    ' position 7 would allow up to 255, the largest total that still fits in the
                    ' byte.
                    num2 = (num2 + CInt((System.Math.Pow(2.0, CDbl(videoWakeupDay)) * (alert))))
                End If
            Next
            Return num2
        End Function

        Public Sub FromByte(ByVal result As Byte)
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    Dim videoWakeupDay As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupDay), propertyInfo.Name), Byte)
                    ' Only the bits at the days' positions are read. Any other bit in the received
                    ' byte, such as bit 7 when the days use 0 to 6, is dropped.
                    Dim alert As EnumGBIsBitAlert = CType(((result >> (videoWakeupDay And 7)) And 1), EnumGBIsBitAlert)
                    propertyInfo.SetValue(Me, alert, Nothing)
                End If
            Next
        End Sub


        ' Properties
        Public Property 周一 As EnumGBIsBitAlert
            Get
                Return Me.周一Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周一Value = value
            End Set
        End Property

        Public Property 周二 As EnumGBIsBitAlert
            Get
                Return Me.周二Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周二Value = value
            End Set
        End Property

        Public Property 周三 As EnumGBIsBitAlert
            Get
                Return Me.周三Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周三Value = value
            End Set
        End Property

        Public Property 周四 As EnumGBIsBitAlert
            Get
                Return Me.周四Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周四Value = value
            End Set
        End Property

        Public Property 周五 As EnumGBIsBitAlert
            Get
                Return Me.周五Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周五Value = value
            End Set
        End Property

        Public Property 周六 As EnumGBIsBitAlert
            Get
                Return Me.周六Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周六Value = value
            End Set
        End Property

        Public Property 周日 As EnumGBIsBitAlert
            Get
                Return Me.周日Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.周日Value = value
            End Set
        End Property


        ' Fields
        Private 周一Value As EnumGBIsBitAlert
        ''' <summary>
        ''' The day fields start at 0, so a new instance has no day selected and encodes to 0.
        ''' </summary>
        Private 周二Value As EnumGBIsBitAlert
        Private 周三Value As EnumGBIsBitAlert
        Private 周四Value As EnumGBIsBitAlert
        Private 周五Value As EnumGBIsBitAlert
        Private 周六Value As EnumGBIsBitAlert
        Private 周日Value As EnumGBIsBitAlert
    End Class

#End Region


#Region "每日定时唤醒时间段及使能标志"

    ''' <summary>
    ''' Packs the daily timed wake-up settings: the enable-flag byte, then the wake and close times
    ''' of slots 1 to 4, in that order.
    ''' </summary>
    Public Class ClassGBVideoWakeUpHourParaSet


        ' Methods
        Public Function ToBytes() As Byte()
            ' num is the write offset into the packet. It starts after the flag byte and advances
            ' by the actual length of each encoded time, not by a fixed step.
            Dim num As Integer
            ' 17 bytes is 1 flag byte plus 8 times of 2 BCD bytes each. A time that encodes to any
            ' other length shifts later fields or overruns the buffer.
            Dim gBVideoWakeUpHourParaSetes As Byte() = New Byte(&H10) {}
            ' enableFlag starts as a new instance; setting it to Nothing makes this throw.
            gBVideoWakeUpHourParaSetes(0) = Me.enableFlag.ToByte
            ' The times start at index 1 because index 0 already holds the enable-flag byte.
            num = 1
            ' The order of these eight copies fixes the layout: for each slot from 1 to 4, the
            ' wake-up time comes first and then the close time. Reordering the copies changes the
            ' packet.
            Dim numArray As Byte() = Me.time1WakeUp.ToBCDBytes
            ' Array.Copy throws ArgumentException if the bytes would run past the end of the
            ' 17-byte buffer, so an over-long time encoding fails here.
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            ' With two-byte times the offset runs 1, 3, 5 and so on, and slot 4's close time lands
            ' at indexes 15 and 16, the last two bytes of the buffer.
            num = (num + (numArray.Length))
            numArray = Me.time1Close.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time2WakeUp.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time2Close.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time3WakeUp.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time3Close.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time4WakeUp.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            numArray = Me.time4Close.ToBCDBytes
            Array.Copy(numArray, 0, gBVideoWakeUpHourParaSetes, num, numArray.Length)
            num = (num + (numArray.Length))
            ' Bytes the copies never reach stay 0, so a shorter time encoding leaves zeros at the
            ' end instead of throwing.
            Return gBVideoWakeUpHourParaSetes
        End Function

        ' Properties
        Public Property enableFlag As ClassGBVideoWakeupOnHourEnableFlag
            Get
                ' This returns the stored reference, not a copy, so setting flag properties
                ' through enableFlag changes what ToBytes writes at index 0.
                Return Me.enableFlagValue
            End Get
            Set(ByVal value As ClassGBVideoWakeupOnHourEnableFlag)
                Me.enableFlagValue = value
            End Set
        End Property

        ''' <summary>
        ''' StruHourMinute is a value type, so this getter returns a copy. Changing hour or minute
        ''' needs a whole new value assigned to the property.
        ''' </summary>
        Public Property time1WakeUp As StruHourMinute
            Get
                Return Me.time1WakeUpValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time1WakeUpValue = value
            End Set
        End Property

        ''' <summary>
        ''' The close time of a slot follows its wake-up time in the packet. Like every time
        ''' property here, it is a value type, so edits need a whole new value assigned.
        ''' </summary>
        Public Property time1Close As StruHourMinute
            Get
                Return Me.time1CloseValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time1CloseValue = value
            End Set
        End Property

        Public Property time2WakeUp As StruHourMinute
            Get
                Return Me.time2WakeUpValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time2WakeUpValue = value
            End Set
        End Property

        Public Property time2Close As StruHourMinute
            Get
                Return Me.time2CloseValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time2CloseValue = value
            End Set
        End Property

        Public Property time3WakeUp As StruHourMinute
            Get
                Return Me.time3WakeUpValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time3WakeUpValue = value
            End Set
        End Property

        Public Property time3Close As StruHourMinute
            Get
                Return Me.time3CloseValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time3CloseValue = value
            End Set
        End Property

        Public Property time4WakeUp As StruHourMinute
            Get
                Return Me.time4WakeUpValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time4WakeUpValue = value
            End Set
        End Property

        Public Property time4Close As StruHourMinute
            Get
                Return Me.time4CloseValue
            End Get
            Set(ByVal value As StruHourMinute)
                Me.time4CloseValue = value
            End Set
        End Property


        ' Fields
        Private enableFlagValue As ClassGBVideoWakeupOnHourEnableFlag = New ClassGBVideoWakeupOnHourEnableFlag
        ''' <summary>
        ''' New StruHourMinute leaves hour and minute at 0, so an untouched slot encodes as the
        ''' digits 0000.
        ''' </summary>
        Private time1WakeUpValue As New StruHourMinute
        Private time1CloseValue As New StruHourMinute
        Private time2WakeUpValue As New StruHourMinute
        Private time2CloseValue As New StruHourMinute
        Private time3WakeUpValue As New StruHourMinute
        Private time3CloseValue As New StruHourMinute
        Private time4WakeUpValue As New StruHourMinute
        Private time4CloseValue As New StruHourMinute
    End Class
#End Region
    ''' <summary>
    ''' 每日定时时间段
    ''' </summary>
    ''' <remarks>bcd</remarks>
    Public Structure StruHourMinute


        ' Methods
        Public Function ToBCDBytes() As Byte()
            ' Encodes the four digits from ToString as BCD, hour first; 08:05 gives the digits
            ' 0805.
            Return ModulePacket.GetBCDArray(ToString(), 4, "")
        End Function

        ''' <summary>
        ''' There is no range check: an hour or minute above 99 yields three digits and the string
        ''' grows past four.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' The "d2" format pads each Byte to at least two digits, so hour 23 and minute 9 give
            ' 2309. ToBCDBytes encodes this same string.
            Return String.Format("{0}{1}", Me.hour.ToString("d2"), Me.minute.ToString("d2"))
        End Function


        ' Properties
        Public Property minute As Byte
            Get
                Return Me.minuteValue
            End Get
            Set(ByVal value As Byte)
                Me.minuteValue = value
            End Set
        End Property

        Public Property hour As Byte
            Get
                Return Me.hourValue
            End Get
            Set(ByVal value As Byte)
                Me.hourValue = value
            End Set
        End Property


        ' Fields
        Private minuteValue As Byte
        Private hourValue As Byte
    End Structure


#Region "每隔一小时并且有使能标志的定时唤醒视频时间段"
    ''' <summary>
    ''' Same bit mapping with positions from EnumGBVideoWakeupOnHourEnableFlag. Bits follow the enum
    ''' values, not the declaration order, which runs from slot 4 down to slot 1.
    ''' </summary>
    Public Class ClassGBVideoWakeupOnHourEnableFlag


        ' Methods
        Public Function ToBytes() As Byte()
            ' This yields the same single byte that ClassGBVideoWakeUpHourParaSet writes at index
            ' 0 of its packet.
            Dim gBVideoWakeupOnHourEnableFlags As Byte() = New Byte(0) {}
            gBVideoWakeupOnHourEnableFlags(0) = Me.ToByte
            Return gBVideoWakeupOnHourEnableFlags
        End Function

        Public Function ToByte() As Byte
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    ' Positions come from EnumGBVideoWakeupOnHourEnableFlag, so each of the four
                    ' 时间段n启用 names must exist as a member there.
                    Dim videoWakeupOnHourEnableFlag As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupOnHourEnableFlag), propertyInfo.Name), Byte)
                    Dim alert As EnumGBIsBitAlert = propertyInfo.GetValue(Me, Nothing)
                    ' If the four properties sit at positions 0 to 3, enabling all of them gives
                    ' 15, and enabling only the one at position 0 gives 1.
                    num2 = (num2 + CInt((System.Math.Pow(2.0, CDbl(videoWakeupOnHourEnableFlag)) * (alert))))
                End If
            Next
            Return num2
        End Function

        Public Sub FromByte(ByVal result As Byte)
            Dim num2 As Integer = 0
            For Each propertyInfo As PropertyInfo In [GetType]().GetProperties
                If (propertyInfo.PropertyType Is GetType(EnumGBIsBitAlert)) Then
                    Dim videoWakeupOnHourEnableFlag As Byte = CType(System.Enum.Parse(GetType(EnumGBVideoWakeupOnHourEnableFlag), propertyInfo.Name), Byte)
                    ' All four properties are set from the byte, overwriting any values assigned
                    ' before.
                    Dim alert As EnumGBIsBitAlert = CType(((result >> (videoWakeupOnHourEnableFlag And 7)) And 1), EnumGBIsBitAlert)
                    propertyInfo.SetValue(Me, alert, Nothing)
                End If
            Next
        End Sub


        ' Properties
        Public Property 时间段4启用 As EnumGBIsBitAlert
            Get
                Return Me.时间段4启用Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.时间段4启用Value = value
            End Set
        End Property

        Public Property 时间段3启用 As EnumGBIsBitAlert
            Get
                Return Me.时间段3启用Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.时间段3启用Value = value
            End Set
        End Property

        Public Property 时间段2启用 As EnumGBIsBitAlert
            Get
                Return Me.时间段2启用Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.时间段2启用Value = value
            End Set
        End Property

        Public Property 时间段1启用 As EnumGBIsBitAlert
            Get
                Return Me.时间段1启用Value
            End Get
            Set(ByVal value As EnumGBIsBitAlert)
                Me.时间段1启用Value = value
            End Set
        End Property


        ' Fields
        Private 时间段4启用Value As EnumGBIsBitAlert
        Private 时间段3启用Value As EnumGBIsBitAlert
        Private 时间段2启用Value As EnumGBIsBitAlert
        Private 时间段1启用Value As EnumGBIsBitAlert
    End Class
#End Region


    ''' <summary>
    ''' Audio and video capability values parsed from a 10-byte block.
    ''' </summary>
    Public Structure StruGBAVProperty
        ''' <summary>
        ''' The properties are auto-implemented with no validation. FromBytes is the only code here
        ''' that fills them, and a default instance holds 0 in each.
        ''' </summary>
        Public Property audioEncodeType As EnumGBAvEncodeType

        Public Property audioSoundChannelNum As Byte


        Public Property audioSampleRate As EnumGBAudioSampleRate

        Public Property audioSampleBit As Byte

        Public Property audioFrameLen As UShort

        ''' <summary>
        ''' FromBytes fills this from a raw byte, so it can hold values outside those
        ''' EnumGBIsBitAlert defines.
        ''' </summary>
        Public Property isSupportAudioOutput As EnumGBIsBitAlert

        Public Property videoEncodeType As EnumGBAvEncodeType

        Public Property maxAudioLogicalChannelNum As Byte

        Public Property maxVideoLogicalChannelNum As Byte

        ''' <summary>
        ''' Needs at least 10 bytes: four single bytes, a 2-byte frame length, then three single
        ''' bytes. Shorter input returns False with every field unchanged, and extra bytes are
        ''' ignored. As a Structure method it fills only the instance it is called on, so calling it
        ''' on a copy leaves the original untouched.
        ''' </summary>
        Public Function FromBytes(ByVal recBytes As Byte()) As Boolean
            ' A Nothing array throws NullReferenceException here instead of returning False.
            If recBytes.Length < 10 Then
                Return False
            End If
            ' The byte offsets are: 0 audio encode type, 1 channel count, 2 sample rate, 3 sample
            ' bits, 4 and 5 frame length, 6 audio output flag, 7 video encode type, 8 and 9 the
            ' maximum audio and video logical channels.
            Dim pos As Integer = 0
            ' Enum fields take the raw byte with no check that it is a defined member.
            Me.audioEncodeType = recBytes(pos)
            pos += 1
            Me.audioSoundChannelNum = recBytes(pos)
            pos += 1
            Me.audioSampleRate = recBytes(pos)
            pos += 1
            Me.audioSampleBit = recBytes(pos)
            pos += 1
            ' Frame length occupies bytes 4 and 5.
            Me.audioFrameLen = ModulePacket.GetShortFromByteArray(recBytes, pos)
            ' The offset advances by two because the frame length spans two bytes. Their byte
            ' order is whatever GetShortFromByteArray reads.
            pos += 2
            Me.isSupportAudioOutput = recBytes(pos)
            pos += 1
            Me.videoEncodeType = recBytes(pos)
            pos += 1
            Me.maxAudioLogicalChannelNum = recBytes(pos)
            pos += 1
            ' The last read is at index 9, which is why the input must be at least 10 bytes long.
            ' pos is not advanced after it because nothing follows.
            Me.maxVideoLogicalChannelNum = recBytes(pos)
            ' True means all nine fields were overwritten from the input.
            Return True
        End Function
    End Structure

End Namespace
