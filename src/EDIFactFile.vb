' Reads a file's text lines and groups them into EDIFact messages: each UNH line starts a new
' EDIFactMessage, and each following line goes to the most recent message. A message's DocLines
' splits that message's own lines into sub-messages, one per LIN line, stopping at UNS. GetLine
' and GetLines search every line of the file by segment type.
Imports Obtaza.Connect.Franchise.DTS.HubData

Public Class EDIFactMessage

  Private _lines As EDIFactLines
  Private _docLines As EDIFactMessages
  Private _index As Integer

#Region "Properties"

  Public ReadOnly Property Lines() As EDIFactLines
    Get
      Return _lines
    End Get
  End Property

  Public ReadOnly Property DocLines() As EDIFactMessages
    Get
      ' Built once on first access and cached, so lines added to Lines afterwards never show up
      ' here.
      If _docLines Is Nothing Then

        _docLines = New EDIFactMessages

        Dim ediFactLine As EDIFactLine
        Dim ediFactMessage As EDIFactMessage = Nothing

        For Each ediFactLine In _lines

          ' Nothing from UNS on is grouped. Lines before the first LIN are also dropped, because
          ' ediFactMessage is still Nothing for them.
          If ediFactLine.Type = "UNS" Then Exit For

          If ediFactLine.Type = "LIN" Then
            ' The index equals the position in the list, so the third LIN line starts a
            ' sub-message with index 2.
            ediFactMessage = New EDIFactMessage(_docLines.Count)
            _docLines.Add(ediFactMessage)
          End If

          If Not ediFactMessage Is Nothing Then
            ediFactMessage.Lines.Add(ediFactLine)
          End If

        Next

      End If

      Return _docLines
    End Get
  End Property

  Public ReadOnly Property Index() As Integer
    Get
      Return _index
    End Get
  End Property

#End Region

  Public Sub New(ByVal index As Integer)
    Me._index = index
    _lines = New EDIFactLines
  End Sub

End Class

Public Class EDIFactMessages
  Inherits List(Of EDIFactMessage)
End Class

Public Class EDIFactFile

  Private _fileName As String
  Private _lines As EDIFactLines
  Private _messages As EDIFactMessages

#Region "Properties"

  Public ReadOnly Property Lines() As EDIFactLines
    Get
      Return _lines
    End Get
  End Property

  Public ReadOnly Property Messages() As EDIFactMessages
    Get
      Return _messages
    End Get
  End Property

#End Region

  Public Sub New(ByVal fileName As String)
    _fileName = fileName
    _lines = New EDIFactLines(System.IO.File.ReadAllLines(fileName))

    _messages = New EDIFactMessages

    For Each edifactline As EDIFactLine In _lines
       ' UNB lines, and lines before the first UNH (such as UNA), belong to no message.
       If edifactline.Type = "UNB" Then Continue For
       ' The UNH line itself is added to its new message by the step below. Example: UNB, UNH,
       ' BGM, UNH, UNT gives message 0 = UNH, BGM and message 1 = UNH, UNT.
       If edifactline.Type = "UNH" Then _messages.Add(New EDIFactMessage(_messages.Count))
       If _messages.Count = 0 Then Continue For

      _messages(_messages.Count - 1).Lines.Add(edifactline)

    Next

  End Sub

  ''' <summary>
  ''' Returns the first match in file order, or Nothing if no line has that type.
  ''' </summary>
  Public Function GetLine(ByVal lineType As String) As EDIFactLine
    For Each ediFactLine As EDIFactLine In Lines
      If ediFactLine.Type = lineType Then Return ediFactLine
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' Always returns a new list in file order, which is empty when nothing matches.
  ''' </summary>
  Public Function GetLines(ByVal lineType As String) As EDIFactLines
    Dim fileLines As New EDIFactLines

    For Each ediFactLine As EDIFactLine In Lines
      If ediFactLine.Type = lineType Then fileLines.Add(ediFactLine)
    Next

    Return fileLines
  End Function

End Class
