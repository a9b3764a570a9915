''' <summary>
''' The DIGSIGSTAMP command, which marks block references for the draw overrule, and the
''' named object dictionary data that the overrule reads.
''' </summary>
Public Class MyCommands

#Region "My Variables"
    ''' <summary>
    ''' Key of the named object dictionary entry, of the mark in each reference's extension
    ''' dictionary and of the print flag in Document.UserData.
    ''' </summary>
    Public Const DictName As String = "DIGSIGSTAMP"
#End Region

#Region "Class Methods"
    ''' <summary>
    ''' The data stored under DictName in the named object dictionary: element 0 is the stamp
    ''' block id, element 1 the placeholder block id. Nothing when there is none.
    ''' </summary>
    Public Shared Function GetNODData(ByVal db As Database) As ResultBuffer
        Using ts As Transaction = db.TransactionManager.StartOpenCloseTransaction()
            Dim nod As DBDictionary = _
                DirectCast(ts.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            If Not nod.Contains(DictName) Then
                Return Nothing
            End If
            Return DirectCast(ts.GetObject(nod.GetAt(DictName), OpenMode.ForRead), Xrecord).Data
        End Using
    End Function

    ''' <summary>
    ''' Asks for the stamp and placeholder blocks, stores both in the named object dictionary
    ''' and marks every reference to the placeholder block. An unknown name or a cancelled
    ''' prompt changes nothing.
    ''' </summary>
    <CommandMethod("DIGSIGSTAMP")> _
    Public Sub DigSigStamp()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim stampName As PromptResult = ed.GetString(vbLf & "Stamp block name: ")
        If stampName.Status <> PromptStatus.OK Then
            ed.WriteMessage(vbLf & "Cancelled, nothing changed." & vbLf)
            Return
        End If
        Dim holderName As PromptResult = ed.GetString(vbLf & "Placeholder block name: ")
        If holderName.Status <> PromptStatus.OK Then
            ed.WriteMessage(vbLf & "Cancelled, nothing changed." & vbLf)
            Return
        End If

        Dim marked As Integer = 0
        Using ts As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = DirectCast(ts.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each name As String In New String() {stampName.StringResult, holderName.StringResult}
                If Not bt.Has(name) Then
                    ed.WriteMessage(vbLf & "No block named " & name & ", nothing changed." & vbLf)
                    Return
                End If
            Next

            ' Replaces the data of an earlier run.
            Dim nod As DBDictionary = _
                DirectCast(ts.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)
            Dim nodData As New Xrecord()
            nodData.Data = New ResultBuffer(New TypedValue(DxfCode.HardPointerId, bt(stampName.StringResult)), _
                                            New TypedValue(DxfCode.HardPointerId, bt(holderName.StringResult)))
            nod.SetAt(DictName, nodData)
            ts.AddNewlyCreatedDBObject(nodData, True)

            Dim holder As BlockTableRecord = _
                DirectCast(ts.GetObject(bt(holderName.StringResult), OpenMode.ForRead), BlockTableRecord)
            For Each refId As ObjectId In holder.GetBlockReferenceIds(True, False)
                Dim ref As DBObject = ts.GetObject(refId, OpenMode.ForWrite)
                If ref.ExtensionDictionary = ObjectId.Null Then
                    ref.CreateExtensionDictionary()
                End If
                Dim extDict As DBDictionary = _
                    DirectCast(ts.GetObject(ref.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                If Not extDict.Contains(DictName) Then
                    Dim mark As New Xrecord()
                    extDict.SetAt(DictName, mark)
                    ts.AddNewlyCreatedDBObject(mark, True)
                End If
                marked += 1
            Next
            ts.Commit()
        End Using
        ed.WriteMessage(vbLf & "Marked " & marked & " block reference(s)." & vbLf)
    End Sub
#End Region

End Class
