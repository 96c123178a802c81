' Game-wide values: world size, prompt history limit, console text colours, alert hold and fade
' times, and pi.
Imports System.Drawing

Module constants
	Public Const C_WORLDSIZE As Integer = 4000
	Public Const C_MAXPROMPTHISTORY As Integer = 512

	''' <summary>
	''' A single double-quote character.
	''' </summary>
	Public Const C_QUOTE As String = """"

	Public C_NORMALTEXT As Color = Color.White
	Public C_ERRORTEXT As Color = Color.OrangeRed
	Public C_WARNINGTEXT As Color = Color.Fuchsia
	Public C_COMMANDTEXT As Color = Color.Ivory

	Public Const C_ALERTHOLDTIME As Single = 8.0F
	Public Const C_ALERTFADETIME As Single = 1.5F

	Public Const C_PI As Single = 3.1415927F
	Public Const C_2PI As Single = 6.2831855F
End Module
