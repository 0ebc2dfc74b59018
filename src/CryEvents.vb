' Turns calls into events so a host can answer parameter prompts, show a parameter dialog or learn
' of errors. Handlers can write back through the ByRef Parameters and Cancelled arguments, and
' with no handler attached both stay unchanged.
Option Compare Text
Public Class CryEvents
    Public Delegate Sub OnQueryParametersEventHandler(ByVal Prompt As String, ByRef Parameters As Object)

    Public Event OnQueryParameters As OnQueryParametersEventHandler
    Public Event OnErrorOccured(ByVal errorMsg As String)
    Public Event ShowParametersDialogEvent(ByRef Parameters As CRAXDRT.ParameterFieldDefinitions, ByRef Cancelled As Boolean)

    Public Sub QueryParameters(ByVal Prompt As String, ByRef Parameters As Object)
        RaiseEvent OnQueryParameters(Prompt, Parameters)
    End Sub

    Public Sub ErrorOccured(ByVal errorMsg As String)
        RaiseEvent OnErrorOccured(errorMsg)
    End Sub

    Public Sub ShowParametersDialog(ByRef Parameters As CRAXDRT.ParameterFieldDefinitions, ByRef Cancelled As Boolean)
        RaiseEvent ShowParametersDialogEvent(Parameters, Cancelled)
    End Sub

End Class
