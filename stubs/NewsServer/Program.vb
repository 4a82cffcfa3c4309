' Stand-in for the script's news server, run on its own: serves a news file (the first argument, or
' news.txt beside the program) on 127.0.0.1, prints its address (the value for NEWS_SERVER_URL) and
' runs until its standard input ends or a line is entered.
Module Program

    Sub Main(args As String())
        Dim newsFile As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "news.txt"))
        Using server As New NewsServer(newsFile)
            Console.WriteLine(server.Url)
            Console.ReadLine()
        End Using
    End Sub

End Module
