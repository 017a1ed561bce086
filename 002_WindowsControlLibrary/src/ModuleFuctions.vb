Public Module ModuleFuctions

    Public Function ConvertStringToDouble(ByVal s As String) As Double
        Dim r As Double = 0
        If s IsNot Nothing AndAlso Double.TryParse(s.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, r) Then Return r
        Return 0
    End Function

    Public Function ConvertSecondToHourStr(ByVal seconds As Long) As String
        Dim sign As String = If(seconds < 0, "-", "")
        seconds = Math.Abs(seconds)
        Return String.Format("{0}{1}:{2:d2}:{3:d2}", sign, seconds \ 3600, (seconds Mod 3600) \ 60, seconds Mod 60)
    End Function

    Public Function ISValideTerminalID(ByVal tid As String, ByVal tidLen As Integer, ByVal isNumberic As Boolean) As Boolean
        If tid Is Nothing OrElse tid.Length <> tidLen Then Return False
        If isNumberic Then Return tid.All(Function(c) Char.IsDigit(c))
        Return True
    End Function

    Public Function SplitArrayToBlocks(ByVal data() As Byte, ByVal blockSize As Integer) As ArrayList
        Dim r As New ArrayList
        If data Is Nothing OrElse blockSize <= 0 Then Return r
        For i As Integer = 0 To data.Length - 1 Step blockSize
            Dim b(Math.Min(blockSize, data.Length - i) - 1) As Byte
            Array.Copy(data, i, b, 0, b.Length)
            r.Add(b)
        Next
        Return r
    End Function

    Public Function GetVehicleInfoByVno(ByVal vno As String, ByVal vehicleInfoHash As Hashtable) As ClassVehicleInfo
        If vno Is Nothing OrElse vehicleInfoHash Is Nothing Then Return Nothing
        For Each v As Object In vehicleInfoHash.Values
            Dim vi As ClassVehicleInfo = TryCast(v, ClassVehicleInfo)
            If vi IsNot Nothing AndAlso vi.VehicleNO = vno Then Return vi
        Next
        Return Nothing
    End Function
End Module
