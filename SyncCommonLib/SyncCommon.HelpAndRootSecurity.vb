Imports System.IO
Imports DorleTra

' Members of SyncCommon that the database utility's (031 SyncUtilLib) windows
' and its copy of old RootPaths rows call (the help windows of 025, 026 and 030 call
' DisplayHelpTopic in the same form).
Partial Public Class SyncCommon

  ''' <summary>
  ''' Opens the product's compiled help (ProductName.chm beside this program) at a topic number,
  ''' without waiting for it.
  ''' </summary>
  Public Sub DisplayHelpTopic(ByVal TopicId As String)
    Dim HelpFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, cMELRADEX.ProductName & ".chm")
    System.Windows.Forms.Help.ShowHelp(Nothing, HelpFile, System.Windows.Forms.HelpNavigator.TopicId, TopicId)
  End Sub

  ''' <summary>
  ''' The check value of a RootPaths row, from the fields that place it (job, root, computer,
  ''' agent) and its flags, kept within 24 bits as the Servers rows' check value is.
  ''' </summary>
  Public Function RootPaths_Security_Calc(ByVal RelationId As Integer, ByVal RootNumber As Short, ByVal ServerId As Integer,
                                          ByVal AgentId As Integer, ByVal Flags As Integer) As Integer
    Dim Value As Long = CLng(RelationId) * 31 + RootNumber * 7 + CLng(ServerId) * 13 + CLng(AgentId) * 17 + (Flags Mod 4800)
    Value = Value Mod 16777216
    If Value < 0 Then Value += 16777216
    Return CInt(Value + 13 + Value Mod 17)
  End Function
End Class
