''' <summary>
''' How replaced field values are encoded: the codes clsFieldReplacements passes on (0 none,
''' 1 HTML, 2 RTF, 3 JSON, 4 SQL).
''' </summary>
Public Enum EncodeTextType
    NoEncode
    isHTML
    isRTF
    isJSON
    isSQL
End Enum
