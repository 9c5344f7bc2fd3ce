''' <summary>
''' Melrirel file line types
''' </summary>
Public Enum MelrirelFileLineTypeEnum
	''' <summary>
	''' Header is 0 and Line is 1 by default numbering.
	''' </summary>
	Header
	Line
End Enum
