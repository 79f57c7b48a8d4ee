Imports System.IO
Imports System.Reflection

''' <summary>
''' Gives each test its own copy of the stand-in's sample store, runs 002's private members and
''' closes the message boxes that 002 shows, keeping their titles.
''' </summary>
Friend Class Harness
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates a unique empty file at once, and the constructor then overwrites it
    ''' with the sample store.
    ''' </summary>
    Public ReadOnly Store As String = Path.GetTempFileName()
    Public ReadOnly Titles As New List(Of String)
    Private ReadOnly closer As New Timer With {.Interval = 50}

    Public Sub New()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SMStore.txt"), Store, True)
        ' The variable is process-wide. Whatever reads SM_STORE after this finds this copy, and it
        ' stays so until another Harness sets it.
        Environment.SetEnvironmentVariable("SM_STORE", Store)
        AddHandler closer.Tick, Sub()
                                    ' ToList takes a snapshot, because Close removes the box from
                                    ' OpenForms while the loop runs. Each title is added before
                                    ' its box closes, on every 50 ms tick.
                                    For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name.Contains("MessageBox")).ToList
                                        Titles.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
    End Sub

    Public Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    Public Function Stored(component As String, key As String) As String
        ' Each line is split on "|", with field 0 the component, 1 the key and 3 the value. First
        ' throws when no line matches.
        Return File.ReadAllLines(Store).Select(Function(l) l.Split("|"c)).First(Function(f) f(0) = component AndAlso f(1) = key)(3)
    End Function

    Public Sub SetStored(component As String, key As String, value As String)
        File.WriteAllLines(Store, File.ReadAllLines(Store).Select(Function(l)
                                                                     Dim f = l.Split("|"c)
                                                                     ' Lines with fewer than four fields, and all lines
                                                                     ' of other keys, are written back unchanged.
                                                                     If f.Length > 3 AndAlso f(0) = component AndAlso f(1) = key Then f(3) = value
                                                                     Return String.Join("|", f)
                                                                 End Function))
    End Sub

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        ' After 5 seconds it gives up without failing, so the caller must assert the condition
        ' itself afterwards.
        Dim until = Date.Now.AddSeconds(5)
        While Not condition() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is stopped first, so no tick runs once the store copy is gone.
        closer.Dispose()
        File.Delete(Store)
    End Sub
End Class
