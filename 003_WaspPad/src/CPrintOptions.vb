''' <summary>
''' Two print switches, both off by default, read by CPrinter's constructor.
''' </summary>
Friend Class CPrintOptions
    Friend m_bOnlyVisibleNodes As Boolean = False
    Friend m_bHideExpanders As Boolean = False
End Class
