' Stand-in for the host's general helpers (Obtaza.CodeBase): file names and the "no date" sentinel.
Imports System.IO

Namespace Obtaza.CodeBase

    Public NotInheritable Class MyFile

        Public Shared Function Join(ByVal folder As String, ByVal fileName As String) As String
            Return Path.Combine(folder, fileName)
        End Function

    End Class

    Public NotInheritable Class MyDateTime

        ''' <summary>The host's "no date" (SQL Server's day zero); an empty staged date (Date.MinValue) is below it.</summary>
        Public Shared ReadOnly MinValue As Date = New Date(1900, 1, 1)

    End Class

End Namespace
