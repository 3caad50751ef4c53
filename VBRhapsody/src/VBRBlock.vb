' Serializable container holding an integer array, a separate length value and a stave count.
Imports System.Xml.Serialization
<Serializable()> Public Class VBRBlock
    Public datalength As Integer
    Public NoOfStaves As Integer
    Public Data() As Integer

End Class
