''' <summary>
''' Reads a .cfg list: one entry a line, its values separated by "|" in the order of the fields
''' given; empty lines and lines starting with "#" are passed over. Each entry gives its values by
''' field name.
''' </summary>
Public Class Reader
    Inherits List(Of Dictionary(Of String, String))

    Public Sub New(file As String, fields As String())
        For Each line As String In IO.File.ReadAllLines(file)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim values As String() = line.Split("|"c)
            Dim entry As New Dictionary(Of String, String)
            For i As Integer = 0 To fields.Length - 1
                entry(fields(i)) = values(i)
            Next
            Add(entry)
        Next
    End Sub

    Public ReadOnly Property Entry(index As Integer) As Dictionary(Of String, String)
        Get
            Return Me(index)
        End Get
    End Property
End Class
