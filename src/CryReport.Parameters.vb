Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class CryReport

    ''' <summary>
    ''' Applies the parameter values once per change: SetParams and CloseReport clear mParamsSet.
    ''' Each parameter field gets the value GetParam finds, converted as SetParamsValues converts.
    ''' A field without one whose prompt starts with "SAF#" is asked of the host through
    ''' OnQueryParameters, and the answer is kept in mUserParams. Fields still without a value go
    ''' to ShowParametersDialogEvent unless NoParamsDialog is set; a cancel there sets
    ''' UnloadRequest. The engine's own prompting is set to EnablePrompting.
    ''' </summary>
    Friend Sub SetParameters(ByVal EnablePrompting As Boolean, ByVal NoParamsDialog As Boolean)
        Dim pDef As CRAXDRT.ParameterFieldDefinition
        Dim tParam As Object
        Dim bMissing As Boolean
        Dim Cancelled As Boolean

        If mParamsSet Then Exit Sub
        If mParams Is Nothing Then mParams = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If mUserParams Is Nothing Then mUserParams = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        mReport.EnableParameterPrompting = EnablePrompting
        pCol = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each pDef In mReport.ParameterFields
            tParam = GetParam(pDef.ParameterFieldName)
            If IsNothing(tParam) And CheckPrompt(pDef.Prompt) Then
                CryEvents.QueryParameters(pDef.Prompt, tParam)
                If Not IsNothing(tParam) Then mUserParams(pDef.ParameterFieldName) = tParam
            End If
            If Not IsNothing(tParam) Then
                pCol(pDef.ParameterFieldName) = tParam
            ElseIf Not pDef.IsCurrentValueSet Then
                bMissing = True
            End If
        Next
        SetParamsValues()

        If bMissing And Not NoParamsDialog Then
            CryEvents.ShowParametersDialog(mReport.ParameterFields, Cancelled)
            If Cancelled Then UnloadRequest = True
        End If
        mParamsSet = True
    End Sub

End Class
