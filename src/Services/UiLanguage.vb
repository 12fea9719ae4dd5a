Namespace Services
    ''' <summary>
    ''' The interface language; the language combo's index 0 and 1 map to these in order.
    ''' </summary>
    Public Enum UiLanguage
        Vietnamese = 0
        ChineseSimplified = 1
    End Enum
End Namespace
