''' <summary>
''' Shared constants: a double-quote string, C_WORLD equal to 16384, and a prompt string.
''' </summary>
Public Module constants

    Public Const C_QUOTE As String =""""
    Public Const C_WORLD As Single = 4096.0F*4
    Friend Const C_PROMPT As String = "=>"
End Module
