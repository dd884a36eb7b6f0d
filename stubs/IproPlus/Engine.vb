' Stands in for the OCR engine's interop types: an engine that makes documents and names its
' converters. The recognition itself is done by Debian's tesseract (see Page).

Public Class Engine

    Public ReadOnly Documents As New Documents
    Public ReadOnly Converters As New Converters

    ''' <summary>
    ''' Nothing to set up: tesseract is started per document.
    ''' </summary>
    Public Sub Init(ByVal A As String, ByVal B As String, ByVal C As String, ByVal D As String)
    End Sub

End Class

Public Class Documents

    Public Function Add() As Document
        Return New Document
    End Function

End Class

Public Class Converters

    ''' <summary>
    ''' Only the XML converter is known; its name is handed back as the converter.
    ''' </summary>
    Public Function Item(ByVal Name As String) As String
        Return Name
    End Function

End Class
