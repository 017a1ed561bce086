''' <summary>
''' Codes 0 to 6; end and error are bracketed because they are keywords.
''' </summary>
Public Enum EnumSubCmdType
    begin = 0
    [end] = 1
    list = 2
    [error] = 3
    add = 4
    delete = 5
    update = 6
End Enum
