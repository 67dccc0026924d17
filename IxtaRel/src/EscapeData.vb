''' <summary>
''' Holds one escape sequence and its parts. The only constructor assigns every field, so the field
''' initializers are always overwritten.
''' </summary>
Public Class EscapeData
    Public entireSequence As String = ""
    Public enabled As Boolean = True
    Public decimalData As String = ""
    Public terminator As String = ""
    Public dataAfterTerminator As String = ""

    Public Sub New(ByVal entireSequence As String, ByVal enabled As Boolean, ByVal decimalData As String, ByVal terminator As String, ByVal dataAfterTerminator As String)
        'Enabled should be set to True to start (The default)
        'Multi-line escape sequences should be handled as a single escape sequence.
        Me.entireSequence = entireSequence
        Me.enabled = enabled
        Me.decimalData = decimalData
        Me.terminator = terminator
        Me.dataAfterTerminator = dataAfterTerminator
    End Sub
End Class
