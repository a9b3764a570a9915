' Stand-in for AutoCAD's program: loads plug-ins like NETLOAD and runs commands read one a line.
' Usage: mono AutoCAD.exe <plug-in.dll>... < commands
Public Module Host
    Private ReadOnly Commands As New Dictionary(Of String, MethodInfo)
    Private ReadOnly Loaded As New List(Of IExtensionApplication)
    Friend Input As TextReader
    Friend Cancelled As Boolean

    Public Sub Main(ByVal args() As String)
        Start(args)
        Run(Console.In)
        Quit()
    End Sub

    ''' <summary>Opens the empty drawing Drawing1 and loads each plug-in.</summary>
    Public Sub Start(ByVal plugins() As String)
        Application.DocumentManager = New DocumentCollection()
        Application.DocumentManager.Activate(New Document())
        Commands.Clear()
        Loaded.Clear()
        For Each path As String In plugins
            For Each type As Type In Assembly.LoadFrom(path).GetTypes()
                For Each method As MethodInfo In type.GetMethods()
                    For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        Commands(command.GlobalName.ToUpperInvariant()) = method
                    Next
                Next
                If GetType(IExtensionApplication).IsAssignableFrom(type) Then
                    Loaded.Add(CType(Activator.CreateInstance(type), IExtensionApplication))
                    Loaded(Loaded.Count - 1).Initialize()
                End If
            Next
        Next
    End Sub

    Public Sub Quit()
        For Each plugin As IExtensionApplication In Loaded
            plugin.Terminate()
        Next
    End Sub

    Public Sub Run(ByVal reader As TextReader)
        Dim outer As TextReader = Input
        Input = reader
        Dim line As String = reader.ReadLine()
        Do While line IsNot Nothing
            Execute(line)
            line = reader.ReadLine()
        Loop
        Input = outer
    End Sub

    Private Sub Execute(ByVal line As String)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim name As String = line.Split(" "c)(0).ToUpperInvariant()
        Dim words() As String = line.Split(New Char() {" "c}, If(name = "ATTDEF", 6, 5))
        Dim edits As Boolean = name = "TEXT" Or name = "ATTDEF" Or name = "INSERT" Or Commands.ContainsKey(name)
        Cancelled = False
        doc.OnCommand("start", name)
        Try
            ' Any edit sets DBMOD to 1, whereas AutoCAD sets separate bits of DBMOD for different
            ' kinds of change.
            If edits Then
                doc.Journal.Add(line)
                doc.Dbmod = 1
            End If
            Select Case name
                Case "TEXT"
                    Block(doc, words(1)).Entities.Add(New DBText With {.Position = At(words, 2), .TextString = words(4)}.ObjectId)
                Case "ATTDEF"
                    Block(doc, words(1)).Entities.Add(New AttributeDefinition With {.Tag = words(2), .Position = At(words, 3), .TextString = words(5)}.ObjectId)
                Case "INSERT"
                    Dim insert As New BlockReference(At(words, 2), Block(doc, words(1)).ObjectId)
                    Block(doc, "*Model_Space").Entities.Add(insert.ObjectId)
                    Block(doc, words(1)).References.Add(insert.ObjectId)
                Case "SAVE"
                    ' SAVE writes the journal of input lines instead of a DWG file, and OPEN
                    ' replays such a file through Run in a new document; AutoCAD reads and writes
                    ' drawing data.
                    File.WriteAllLines(words(1), doc.Journal)
                    doc.Database.Filename = words(1)
                    doc.Dbmod = 0
                Case "OPEN"
                    Dim opened As New Document()
                    Application.DocumentManager.Activate(opened)
                    Run(New StringReader(File.ReadAllText(words(1))))
                    opened.Database.Filename = words(1)
                    opened.Dbmod = 0
                Case "REGEN"
                    Draw(doc, Console.Out, False)
                Case "PLOT", "PUBLISH"
                    Console.Write("Plot file: ")
                    Dim target As String = If(Input.ReadLine(), "*Cancel*")
                    Cancelled = target = "*Cancel*"
                    If Not Cancelled Then
                        ' Plotting stores its settings in the drawing.
                        doc.Dbmod = 1
                        Using plot As New StreamWriter(target)
                            Draw(doc, plot, True)
                        End Using
                    End If
                Case Else
                    If Not Commands.ContainsKey(name) Then Throw New System.Exception("Unknown command: " & name)
                    ' A new instance of the declaring class is made for every run, whereas AutoCAD
                    ' keeps one instance per document for command methods that are not shared.
                    Commands(name).Invoke(Activator.CreateInstance(Commands(name).DeclaringType), Nothing)
            End Select
            doc.OnCommand(If(Cancelled, "cancel", "end"), name)
        Catch ex As System.Exception
            Console.WriteLine(If(ex.InnerException, ex).Message)
            doc.OnCommand("fail", name)
        End Try
    End Sub

    Private Function At(ByVal words() As String, ByVal index As Integer) As Point3d
        Return New Point3d(Val(words(index)), Val(words(index + 1)), 0)
    End Function

    ''' <summary>The named block of the drawing, created on first use.</summary>
    Private Function Block(ByVal doc As Document, ByVal name As String) As BlockTableRecord
        Dim table As BlockTable = doc.Database.BlockTableId.Target
        If Not table.Has(name) Then table.SetAt(name, New BlockTableRecord())
        Return table(name).Target
    End Function

    ''' <summary>Draws model space through the overrules.</summary>
    Private Sub Draw(ByVal doc As Document, ByVal output As TextWriter, ByVal plotting As Boolean)
        Dim wd As New WorldDraw() With {.Output = output}
        wd.Context.Database = doc.Database
        wd.Context.IsPlotGeneration = plotting
        For Each id As ObjectId In Block(doc, "*Model_Space")
            Overrule.Draw(id.Target, wd)
        Next
    End Sub
End Module
