Namespace GBPlatform
    ''' <summary>
    ''' Decodes a 32-bit status word into enum properties. otherBits keeps every undecoded bit so
    ''' that GetPositionStatus can rebuild the word with them unchanged.
    ''' </summary>
    Public Class ClassGBPositionStatus
        Private is24bitLoadOn As Boolean
        Private otherBits As UInteger

        Public Property ACC状态 As EnumGBACCStatus
        Public Property 定位状态 As EnumGBPosStatus
        Public Property 纬向 As EnumGBWeiduStatus
        Public Property 经向 As EnumGBJingDuStatus
        Public Property 运营状态 As EnumGBYunYingStatus
        Public Property 经纬度加密状态 As EnumGBJingWeiEncryptStatus
        Public Property LoadOnStatus As EnumLoadOnState
        Public Property 油路状态 As EnumGBYouLuStatus
        Public Property 电路状态 As EnumGBDianLuStatus
        Public Property 车门锁状态 As EnumGBDoorLockStatus

        ''' <summary>
        ''' Must run before GetPositionStatus, because it sets the layout flag and otherBits. Always
        ''' returns True.
        ''' </summary>
        Public Function FromLong(ByVal v As Long, ByVal is24bitLoadOn As Boolean) As Boolean
            Me.is24bitLoadOn = is24bitLoadOn
            ACC状态 = CType(v And 1, EnumGBACCStatus)
            定位状态 = CType((v >> 1) And 1, EnumGBPosStatus)
            纬向 = CType((v >> 2) And 1, EnumGBWeiduStatus)
            经向 = CType((v >> 3) And 1, EnumGBJingDuStatus)
            运营状态 = CType((v >> 4) And 1, EnumGBYunYingStatus)
            经纬度加密状态 = CType((v >> 5) And 1, EnumGBJingWeiEncryptStatus)
            ' In the 24-bit layout the load state is the single bit 24; otherwise it is bits 8 and
            ' 9. For example, v = &H200 gives 2 in the default layout and 0 in the 24-bit one.
            If is24bitLoadOn Then
                LoadOnStatus = CType((v >> 24) And 1, EnumLoadOnState)
            Else
                LoadOnStatus = CType((v >> 8) And 3, EnumLoadOnState)
            End If
            油路状态 = CType((v >> 10) And 1, EnumGBYouLuStatus)
            电路状态 = CType((v >> 11) And 1, EnumGBDianLuStatus)
            车门锁状态 = CType((v >> 12) And 1, EnumGBDoorLockStatus)
            ' &HFFFFE0C0 clears bits 0 to 5 and 8 to 12, the fields decoded above, so bits 6, 7
            ' and 13 to 31 are kept.
            otherBits = CUInt(v And &HFFFFE0C0L)
            ' Not binds tighter than And, and And tighter than Or, so this reads (otherBits And
            ' Not bit24) Or (v And &H300). In the 24-bit layout, bit 24 moves into the decoded
            ' field and bits 8 and 9 go back into otherBits.
            If is24bitLoadOn Then otherBits = otherBits And Not &H1000000UI Or CUInt(v And &H300L)
            Return True
        End Function

        Public Function GetPositionStatus() As UInteger
            Dim v As UInteger = otherBits
            ' Each field is ORed onto otherBits at its own position. Single-bit properties must
            ' hold 0 or 1, since only the load state is masked to its width.
            v = v Or CUInt(ACC状态) Or (CUInt(定位状态) << 1) Or (CUInt(纬向) << 2) Or (CUInt(经向) << 3)
            v = v Or (CUInt(运营状态) << 4) Or (CUInt(经纬度加密状态) << 5)
            If is24bitLoadOn Then
                ' Only the low bit is kept, so LoadOnStatus 2 (重车) encodes as 0 in this layout.
                v = v Or ((CUInt(LoadOnStatus) And 1UI) << 24)
            Else
                v = v Or ((CUInt(LoadOnStatus) And 3UI) << 8)
            End If
            v = v Or (CUInt(油路状态) << 10) Or (CUInt(电路状态) << 11) Or (CUInt(车门锁状态) << 12)
            Return v
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", ACC状态, 定位状态, 纬向, 经向, 运营状态, 经纬度加密状态, LoadOnStatus, 油路状态, 电路状态, 车门锁状态)
        End Function
    End Class
End Namespace
