' Stand-in for the host's parameter library (Mellaria.SAF.SAFParamsTypeLib), which cannot be had
' here: a bag of named values. A value in a section ("General" / "LogFile") is kept under the
' dotted name "General.LogFile"; SAFServFunctions.ParamsValue reads and writes them.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(Key As String) As Boolean
        Sub Remove(Key As String)
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(Key As String) As Boolean Implements ISAFParams.Exists
            Return Values.ContainsKey(Key)
        End Function

        Public Sub Remove(Key As String) Implements ISAFParams.Remove
            Values.Remove(Key)
        End Sub
    End Class

End Namespace
