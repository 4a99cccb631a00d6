''' <summary>Writes settings to a .cfg file of key=value lines.</summary>
Public Module CFGread
    ''' <summary>Sets the key's value, adding the key where the file lacks it.</summary>
    Public Sub WriteCfgValue(key As String, value As String, file As String)
        Dim lines As List(Of String) = If(IO.File.Exists(file), IO.File.ReadAllLines(file).ToList(), New List(Of String))
        Dim index As Integer = lines.FindIndex(Function(l) l.StartsWith(key & "="))
        If index < 0 Then lines.Add(key & "=" & value) Else lines(index) = key & "=" & value
        IO.File.WriteAllLines(file, lines)
    End Sub
End Module
