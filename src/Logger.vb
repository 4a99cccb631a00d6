''' <summary>Appends the scripts' errors to scripts\CarDealership\CarDealership.log.</summary>
Public Module Logger
    ''' <summary>
    ''' Appends one timestamped line per call; a missing folder makes AppendAllText throw.
    ''' </summary>
    Public Sub Log(text As String)
        IO.File.AppendAllText(Application.StartupPath & "\scripts\CarDealership\CarDealership.log", Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine)
    End Sub
End Module
