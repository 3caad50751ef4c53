''' <summary>
''' Plain holder of one character and three integers in public fields.
''' </summary>
Public Class Symbol
    Public C As Char
    Public X As Integer
    Public Y As Integer
    Public S As Integer
End Class
