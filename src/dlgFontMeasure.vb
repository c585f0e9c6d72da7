''' <summary>
''' A dialog that is never shown. FindTwipLength only takes its Graphics to measure the width of
''' report text in the reporter's font.
''' </summary>
Friend Class dlgFontMeasure
    Inherits Form
End Class
