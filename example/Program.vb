''' <summary>
''' Adds two events to the current week through one GoogleConnector, built from the first two
''' command-line arguments as user and password, then reads the week back through a second connector
''' and prints each Planer row.
''' </summary>
Module Program
    Sub Main(args As String())
        ' DayOfWeek counts Sunday as 0, so on a Wednesday od is three days back and doo is the
        ' next Sunday.
        Dim od As Date = Today.AddDays(-Today.DayOfWeek), doo As Date = od.AddDays(7)
        Using prvi As New GoogleConnector(args(0), args(1), od, doo)
            Console.WriteLine("Alive: " & prvi.Alive)
            Dim redovi As New DataTable()
            redovi.Columns.Add("Tekst")
            redovi.Columns.Add("DatumOd", GetType(Date))
            redovi.Columns.Add("DatumDo", GetType(Date))
            redovi.Rows.Add("Sastanak", od.AddDays(1).AddHours(9), od.AddDays(1).AddHours(10))
            redovi.Rows.Add("Ručak", od.AddDays(2).AddHours(12), od.AddDays(2).AddHours(13))
            Console.WriteLine("DodajRedove: " & prvi.DodajRedove(redovi.Select()))
        End Using
        Using drugi As New GoogleConnector(args(0), args(1), od, doo)
            Console.WriteLine("Alive: " & drugi.Alive)
            For Each red As DataRow In drugi.Planer.Rows
                Console.WriteLine($"{red("DatumOd")} - {red("DatumDo")}  {red("Tekst")}")
            Next
        End Using
    End Sub
End Module
