''' <summary>
''' Seven integer codes, numbered 0 to 6 explicitly in order.
''' </summary>
Public Enum EnumChineseWeek
    星期日 = 0
    星期一 = 1
    星期二 = 2
    星期三 = 3
    星期四 = 4
    星期五 = 5
    星期六 = 6
End Enum
