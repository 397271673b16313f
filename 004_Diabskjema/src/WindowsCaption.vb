Option Compare Text

Module WindowsCaption
    Private OverskriftWindows As String
    Function HentCaption() As String


        '********************************************************************************************************************************
        '
        'Overskrift syns ikke når man trykker ALT+TAB.  Kan se aktive prosesser med navn.
        'Men den kan ikke brukes pga at vi ikke vet hva som er "VisualBasic"-prosessen som kjører tabellen i TreeAbacus ....
        '
        '********************************************************************************************************************************

        Dim Process As Process

        For Each Process In Process.GetProcesses()
            ' Each pass overwrites the field, so only the name of the process that GetProcesses
            ' lists last is kept.
            OverskriftWindows = Process.ProcessName
        Next Process

        ' With no processes listed, this returns the previous call's value, or Nothing on the
        ' first call.
        Return OverskriftWindows

    End Function
End Module
