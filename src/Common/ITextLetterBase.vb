''' <summary>
''' A document drawn with iTextSharp, handed on as the bytes of the finished file.
''' </summary>
Public Interface ITextLetterBase
    ReadOnly Property DocumentBytes As Byte()
End Interface
