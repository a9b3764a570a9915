''' <summary>
''' Drives the plug-in through the stand-in host, as AutoCAD.exe does with the lines of its input.
''' data/signed.dwg is the session of the README, saved by the host and signed with openssl.
''' </summary>
Public Class HostTests
    ''' <summary>
    ''' The line that REGEN or a plot prints for the signer in the stamp. The tests look for it, or
    ''' for its CN part, to tell the stamp from the placeholder.
    ''' </summary>
    Private Const Subject As String = "TEXT 100,65 E=signer@example.com, O=DigSigStamp Tests, CN=Test Signer"
    ''' <summary>
    ''' Printed in place of the stamp whenever the drawing does not count as saved, unchanged and
    ''' validly signed.
    ''' </summary>
    Private Const Placeholder As String = "TEXT 100,60 NOT SIGNED"
    Private ReadOnly Signed As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "signed.dwg")
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so this folder and the files written
    ''' in New are set up again before every test.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "work")).FullName
    Private ReadOnly Plot As String = Path.Combine(Work, "plot.txt")

    Public Sub New()
        ' The extra INSERT line changes the bytes while the old .p7s is kept, so the signature
        ' decodes but no longer matches. junk.dwg keeps the exact bytes, but its .p7s is not DER,
        ' so decoding it fails.
        File.WriteAllText(Path.Combine(Work, "tampered.dwg"), File.ReadAllText(Signed) & "INSERT STAMP 9 9" & vbLf)
        File.Copy(Signed & ".p7s", Path.Combine(Work, "tampered.dwg.p7s"), True)
        File.Copy(Signed, Path.Combine(Work, "junk.dwg"), True)
        File.WriteAllText(Path.Combine(Work, "junk.dwg.p7s"), "not a signature")
    End Sub

    ''' <summary>Starts the host with the plug-in, runs the lines, ends it; returns what it printed.</summary>
    Private Function Session(ByVal lines As String) As String
        Dim output As New StringWriter()
        Console.SetOut(output)
        ' Start replaces the document collection, so each session begins with a fresh Drawing1 and
        ' a newly loaded plug-in. ActiveDocument afterwards is the last drawing this session
        ' opened.
        Host.Start(New String() {GetType(MyPlugin).Assembly.Location})
        ' {0} is the signed file, {1} the work folder, {2} the whole text of the signed drawing
        ' and {3} the plot file. With {2}, the signed session is replayed into the unsaved
        ' Drawing1, and its text is inserted without being formatted again.
        Host.Run(New StringReader(String.Format(lines, Signed, Work, File.ReadAllText(Signed), Plot)))
        Host.Quit()
        Return output.ToString()
    End Function

    Private ReadOnly Property ActiveDocument As Document
        Get
            Return Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    <Fact>
    Public Sub LoadWritesTheDemandLoadEntry()
        Dim appKey As String = HostApplicationServices.Current.UserRegistryProductRootKey & "\Applications\DigSigStamp"
        ' Passing False means no error if the key is absent, so the entry found afterwards must
        ' have been written by loading the plug-in in an otherwise empty session.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(appKey, False)
        Session("")
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(appKey)
            Assert.Equal(2, key.GetValue("LOADCTRLS"))
            Assert.Equal(GetType(MyPlugin).Assembly.Location, key.GetValue("LOADER"))
            Assert.Equal(1, key.GetValue("MANAGED"))
        End Using
    End Sub

    <Fact>
    Public Sub MarkStoresStampAndPlaceholderAndMarksReferences()
        ' Replaying the signed drawing's own lines runs its DIGSIGSTAMP, which must find exactly
        ' one reference to mark.
        Assert.Contains("Marked 1 block reference(s).", Session("{2}"))
        Dim db As Database = ActiveDocument.Database
        Dim data() As TypedValue = MyCommands.GetNODData(db).AsArray()
        Dim table As BlockTable = db.TransactionManager.StartOpenCloseTransaction().GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        ' ObjectId equality compares the wrapped objects by reference, so these checks prove the
        ' two hard pointers name the STAMP and NOSTAMP block records themselves.
        Assert.True(table("STAMP") = CType(data(0).Value, ObjectId))
        Assert.True(table("NOSTAMP") = CType(data(1).Value, ObjectId))
    End Sub

    <Theory>
    <InlineData("NOSTAMP" & vbLf & "NOPE")>
    <InlineData("*Cancel*")>
    Public Sub MarkWithUnknownBlockOrCancelChangesNothing(ByVal answers As String)
        ' The TEXT line creates block NOSTAMP, so in the first case only the second answer is
        ' unknown. Both names are checked before the named object dictionary is written. The
        ' second case cancels at the first prompt.
        Session("TEXT NOSTAMP 0 0 n" & vbLf & "DIGSIGSTAMP" & vbLf & answers)
        Assert.Null(MyCommands.GetNODData(ActiveDocument.Database))
    End Sub

    <Fact>
    Public Sub SignedUnchangedDrawingShowsStamp()
        Dim output As String = Session("OPEN {0}" & vbLf & "REGEN")
        Assert.Contains(Subject, output)
        ' The signing time is built in UTC and turned into local time, so the expected text
        ' follows the time zone and culture that the test runs in.
        Assert.Contains("TEXT 100,60 " & New DateTime(2036, 12, 12, 20, 26, 17, DateTimeKind.Utc).ToLocalTime().ToString(), output)
        Assert.Contains("TEXT 100,70 Signed by", output)
        ' The unmarked STAMP reference draws as itself, without attribute definitions.
        Assert.Contains("TEXT 0,20 Signed by", output)
        Assert.DoesNotContain("never drawn", output)
        Assert.DoesNotContain("NOT SIGNED", output)
    End Sub

    <Theory>
    <InlineData("{2}REGEN")>
    <InlineData("{2}SAVE {1}/unsigned.dwg" & vbLf & "REGEN")>
    <InlineData("OPEN {0}" & vbLf & "INSERT STAMP 5 5" & vbLf & "REGEN")>
    <InlineData("OPEN {1}/tampered.dwg" & vbLf & "REGEN")>
    <InlineData("OPEN {1}/junk.dwg" & vbLf & "REGEN")>
    Public Sub UnsavedUnsignedChangedOrTamperedDrawingShowsPlaceholder(ByVal lines As String)
        Dim output As String = Session(lines)
        Assert.Contains(Placeholder, output)
        Assert.DoesNotContain("Test Signer", output)
    End Sub

    <Fact>
    Public Sub MarkedReferenceOfDatabaseWithoutDocumentDraws()
        ' EMPTY is answered for both the stamp and the placeholder. The second Session then
        ' replaces the document collection, so this database no longer belongs to any document.
        Session("INSERT EMPTY 0 0" & vbLf & "DIGSIGSTAMP" & vbLf & "EMPTY" & vbLf & "EMPTY")
        Dim db As Database = ActiveDocument.Database
        Session("")
        Dim wd As New Autodesk.AutoCAD.GraphicsInterface.WorldDraw()
        wd.Context.Database = db
        Dim table As BlockTable = db.TransactionManager.StartOpenCloseTransaction().GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        ' A reference with the default position whose block is model space draws model space's
        ' entities, including the marked EMPTY reference, through the overrules. It must return
        ' True rather than throw.
        Assert.True(New BlockReference(Nothing, table("*Model_Space")).WorldDraw(wd))
    End Sub

    <Fact>
    Public Sub PlotOfUnchangedSignedDrawingPrintsStampOnce()
        ' PLOT takes the next input line, {3}, as the path of its plot file.
        Dim output As String = Session("OPEN {0}" & vbLf & "PLOT" & vbLf & "{3}" & vbLf & "REGEN")
        Assert.Contains(Subject, File.ReadAllText(Plot))
        ' Plotting changed the drawing and the flag is gone, so the next regen shows the placeholder.
        Assert.Contains(Placeholder, output)
        Assert.DoesNotContain("Test Signer", output)
    End Sub

    <Fact>
    Public Sub PlotOfChangedDrawingPrintsPlaceholder()
        Session("OPEN {0}" & vbLf & "INSERT STAMP 5 5" & vbLf & "PUBLISH" & vbLf & "{3}")
        Assert.Contains(Placeholder, File.ReadAllText(Plot))
        Assert.DoesNotContain("Test Signer", File.ReadAllText(Plot))
    End Sub

    <Theory>
    <InlineData("*Cancel*")>
    <InlineData("/no/such/folder/plot.txt")>
    Public Sub CancelledOrFailedPlotLeavesNoFlag(ByVal plotFile As String)
        ' A cancelled answer ends with CommandCancelled. A missing folder makes the StreamWriter
        ' throw, so Execute raises CommandFailed. Neither may leave the print flag behind.
        Session("PLOT" & vbLf & plotFile)
        Assert.False(ActiveDocument.UserData.Contains(MyCommands.DictName))
    End Sub

    <Fact>
    Public Sub AfterTerminatePlotSetsNoFlag()
        Session("OPEN {0}")
        ' The opened signed drawing is still active after Quit has called Terminate, so this plot
        ' must show the placeholder instead of the stamp.
        Host.Run(New StringReader("PLOT" & vbLf & Plot))
        Assert.Contains(Placeholder, File.ReadAllText(Plot))
    End Sub
End Class
