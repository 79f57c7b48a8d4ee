Imports System.Runtime.InteropServices

''' <summary>
''' Receives the reports of the state machines through their client DLLs. A report whose text is
''' "&lt;Key&gt;=&lt;value&gt;" updates that parameter's rows; any other report is shown to the user.
''' The reports arrive on the client DLL's own thread, so they are handed to the main form's thread.
''' </summary>
Friend Class ErrorHandler

    <DllImport("SEMClient.dll", EntryPoint:="fnSEMCtrl_RegisterErrorCallback", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnSEMCtrl_RegisterErrorCallback(ByVal callback As ErrorCallback) As Integer
    End Function

    <DllImport("AFMClient.dll", EntryPoint:="fnAFMCtrl_RegisterErrorCallback", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnAFMCtrl_RegisterErrorCallback(ByVal callback As ErrorCallback) As Integer
    End Function

    <DllImport("ChamberClient.dll", EntryPoint:="fnChamberCtrl_RegisterErrorCallback", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnChamberCtrl_RegisterErrorCallback(ByVal callback As ErrorCallback) As Integer
    End Function

    <DllImport("EDXClient.dll", EntryPoint:="fnEDXCtrl_RegisterErrorCallback", CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function fnEDXCtrl_RegisterErrorCallback(ByVal callback As ErrorCallback) As Integer
    End Function

    Public mainForm As MainForm

    ' The client DLLs hold only function pointers, so each delegate is kept alive here.
    Private _callbacks As New Dictionary(Of String, ErrorCallback)

    Public Sub EnableErrorHandler(component As String)
        Dim callback As ErrorCallback = Sub(timeStamp, errorCode, errorString) Report(component, errorCode, errorString)
        _callbacks(component) = callback
        Try
            Select Case component
                Case "SEM"
                    fnSEMCtrl_RegisterErrorCallback(callback)
                Case "AFM"
                    fnAFMCtrl_RegisterErrorCallback(callback)
                Case "Chamber"
                    fnChamberCtrl_RegisterErrorCallback(callback)
                Case "EDX"
                    fnEDXCtrl_RegisterErrorCallback(callback)
            End Select
        Catch ex As DllNotFoundException
            MsgBox(String.Format("{0}Client.dll not found - please make sure that it is in the same directory as the application.", component), MsgBoxStyle.Critical, "Client DLL Not Found")
        End Try
    End Sub

    Private Sub Report(component As String, errorCode As Integer, errorString As String)
        Dim message As String = If(errorString, "")
        mainForm.BeginInvoke(Sub()
                                 Dim parameter = Text.RegularExpressions.Regex.Match(message, "^([A-Za-z0-9_:]+)=(.*)$")
                                 If parameter.Success Then
                                     mainForm.UpdateParameter(component, parameter.Groups(1).Value, parameter.Groups(2).Value)
                                 Else
                                     MsgBox(String.Format("{0} State Machine: {1}{2}{2}{3}", component,
                                                          [Enum].GetName(GetType(NamedParameter.SMStatusCodes), errorCode), vbCrLf, message),
                                            MsgBoxStyle.Exclamation, "State Machine Error")
                                 End If
                             End Sub)
    End Sub

End Class
