' Stand-in for the host's contract assembly: the members that a plug-in implements.
Public Interface IPlugin
    ReadOnly Property Name As String
    Function Show(CurrentUser As String, Connectionstring As String, Parentform As Object) As Object
End Interface
