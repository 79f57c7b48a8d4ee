Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The stand-in LAN that test.sh brings up (stubs/lan): the boards' state files, changed by a test and
''' put back afterwards, and 001's private members.
''' </summary>
Friend Class Lan
    Implements IDisposable

    Public Const Board1 As String = "10.213.77.21"
    Public Const Board2 As String = "10.213.77.22"
    Private ReadOnly saved As New Dictionary(Of String, String)

    ''' <summary>Keeps the state of these boards, and of each board that SetState changes, to put back.</summary>
    Public Sub New(ParamArray boards As Integer())
        For Each board In boards
            saved(StateFile(board)) = File.ReadAllText(StateFile(board))
        Next
    End Sub

    Public Shared Function StateFile(board As Integer) As String
        Return Path.Combine(If(Environment.GetEnvironmentVariable("LAN_DIR"), "/tmp/jl-lan"), "board" & board & ".json")
    End Function

    ''' <summary>Sets one value of a board's state, JSON as it stands in the file.</summary>
    Public Sub SetState(board As Integer, key As String, json As String)
        Dim file = StateFile(board)
        If Not saved.ContainsKey(file) Then saved(file) = IO.File.ReadAllText(file)
        ' Written beside it and moved over it, so that a board never reads half a file.
        IO.File.WriteAllText(file & ".new", Regex.Replace(IO.File.ReadAllText(file), """" & key & """: (""[^""]*""|[^,\n]*)", """" & key & """: " & json.Replace("$", "$$")))
        IO.File.Replace(file & ".new", file, Nothing)
    End Sub

    Public Shared Function GetState(board As Integer, key As String) As String
        Return Regex.Match(File.ReadAllText(StateFile(board)), """" & key & """: ""?([^"",\n]*)").Groups(1).Value
    End Function

    Public Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Public Shared Sub SetField(target As Object, name As String, value As Object)
        target.GetType.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>Answers the next message box with the button of that text; the function returned stops it and gives the box's title.</summary>
    Public Shared Function Answer(button As String, Optional seconds As Integer = 30) As Func(Of String)
        Dim title As String = Nothing
        Dim clicker As New Timer With {.Interval = 100}
        Dim until = Date.Now.AddSeconds(seconds)
        AddHandler clicker.Tick, Sub()
                                     Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name.Contains("MessageBox"))
                                     Dim choice = box?.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = button)
                                     If choice IsNot Nothing Then
                                         title = box.Text
                                         choice.PerformClick()
                                     End If
                                     If choice IsNot Nothing OrElse Date.Now > until Then clicker.Dispose()
                                 End Sub
        clicker.Start()
        Return Function()
                   clicker.Dispose()
                   Return title
               End Function
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In saved
            File.WriteAllText(s.Key, s.Value)
        Next
    End Sub
End Class
