' Draws a digital-signature stamp in place of flagged block references in AutoCAD. DSOverruleBag
' registers a DrawableOverrule on BlockReference. The overrule is filtered to references whose
' extension dictionary holds the MyCommands.DictName entry. Its WorldDraw reads a stamp block id
' and a placeholder block id from the named object dictionary and verifies the signature of the
' saved DWG file. It then draws either the stamp block, with attribute text filled from the
' certificate, or the placeholder block. MyPlugin creates the bag on load, follows the active
' document and keeps a per-document UserData flag while PLOT or PUBLISH runs; GetSigInfo reads
' that flag when DBMOD is nonzero.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface

Imports System.Runtime.InteropServices
Imports ACSIGNCORE16Lib

''' <summary>
''' Owns the overrules and their registration against one RXClass. The class lives in a shared
''' field, so the value last set by a constructor is used by the parameterless Register and
''' Unregister of every instance.
''' </summary>
Public Class DSOverruleBag
    Implements IDisposable

#Region "My Variables"
    Private mOverrules As List(Of Overrule)
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Defaults to BlockReference; the constructor that takes an RXClass overwrites it for all
    ''' instances.
    ''' </summary>
    Private Shared mRegisterClass As RXClass = RXObject.GetClass(GetType(BlockReference))
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds the overrule list but does not register it, so nothing is drawn differently until
    ''' Register is called.
    ''' </summary>
    Public Sub New()
        MyOverrules = New List(Of Overrule)()
        MyOverrules.Add(New DSDrawOverrule(Me))
    End Sub

    ''' <summary>
    ''' Passing Nothing stores Nothing as the shared class, after which the parameterless Register
    ''' and Unregister do nothing.
    ''' </summary>
    Public Sub New(ByVal regClass As RXClass)
        MyOverrules = New List(Of Overrule)()
        MyOverrules.Add(New DSDrawOverrule(Me))
        RegisterClass = regClass
        If regClass IsNot Nothing Then
            Register(RegisterClass)
        End If
    End Sub
#End Region

#Region "Class Properties"
    Friend Shared Property RegisterClass() As RXClass
        Get
            Return mRegisterClass
        End Get
        Set(ByVal value As RXClass)
            mRegisterClass = value
        End Set
    End Property

    Private Property MyOverrules() As List(Of Overrule)
        Get
            Return mOverrules
        End Get
        Set(ByVal value As List(Of Overrule))
            mOverrules = value
        End Set
    End Property
#End Region

#Region "Class Methods"
    Friend Sub Register(ByVal regClass As RXClass)
        If regClass IsNot Nothing Then
            For Each iOverrule As Overrule In MyOverrules
                ' Each overrule is added for regClass and then limited by the extension dictionary
                ' filter, so only block references carrying the DictName entry reach WorldDraw.
                Overrule.AddOverrule(regClass, iOverrule, False)
                iOverrule.SetExtensionDictionaryEntryFilter(MyCommands.DictName)
            Next
            ' Overruling is a process-wide switch; without it no registered overrule is called.
            Overrule.Overruling = True
        End If
    End Sub

    Friend Sub Register()
        Register(RegisterClass)
    End Sub

    Friend Sub Unregister(ByVal regClass As RXClass)
        If regClass IsNot Nothing Then
            For Each iOverrule As Overrule In MyOverrules
                Overrule.RemoveOverrule(regClass, iOverrule)
            Next
            ' Clearing the process-wide switch stops every registered overrule from being called,
            ' not only the ones in this bag.
            Overrule.Overruling = False
        End If
    End Sub

    Friend Sub Unregister()
        Unregister(RegisterClass)
    End Sub
#End Region

#Region "IDisposable implementation"
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Removes the overrules from AutoCAD before disposing them, so no disposed
                ' overrule stays registered with AutoCAD.
                Unregister(RegisterClass)
                For Each iOverrule As Overrule In MyOverrules
                    iOverrule.Dispose()
                Next
                mOverrules = Nothing
            End If
        End If
        ' Set outside the disposing check, so a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Replaces the drawing of filtered block references with a stamp or placeholder block; it
    ''' holds a reference back to its bag.
    ''' </summary>
    Private Class DSDrawOverrule
        Inherits DrawableOverrule

#Region "My Variables"
        Private mContainer As DSOverruleBag
#End Region

#Region "Constructors"
        Friend Sub New(ByVal container As DSOverruleBag)
            MyBase.New()
            mContainer = container
        End Sub
#End Region

#Region "Class Methods"
        ''' <summary>
        ''' Returns "&lt;Not set&gt;" for Nothing; otherwise it builds a DateTime to the second and
        ''' formats it with the current culture. Fields that do not form a valid date make the
        ''' DateTime constructor throw.
        ''' </summary>
        Public Function AdskTimeToString(ByVal theTime As AdskSystemTime) As String
            If theTime Is Nothing Then
                Return "<Not set>"
            End If

            Dim sigTime As New DateTime(theTime.Year, _
                                        theTime.Month, _
                                        theTime.Day, _
                                        theTime.Hour, _
                                        theTime.Minutes, _
                                        theTime.Seconds)
            Return sigTime.ToString()
        End Function

        Public Overrides Function SetAttributes(ByVal drawable As Drawable, ByVal traits As DrawableTraits) As Int32
            ' ORs a fixed flag into the attributes that the base overrule reports.
            Return 256 Or MyBase.SetAttributes(drawable, traits)
        End Function

        ''' <summary>
        ''' Returns True after drawing a stamp or placeholder; otherwise it defers to the base
        ''' drawing.
        ''' </summary>
        Public Overrides Function WorldDraw(ByVal drawable As Drawable, ByVal wd As WorldDraw) As Boolean
            Dim brThumb As BlockReference = Nothing
            Dim brRes As Boolean = True 'Return 'Continue'
            Dim myBlockReference As BlockReference = CType(drawable, BlockReference)
            Dim stampBlockId As ObjectId
            Dim placeholderBlockId As ObjectId

            Dim db As Database = wd.Context.Database
            If db IsNot Nothing Then
                ' The result buffer is read positionally: element 0 is the stamp block id and
                ' element 1 is the placeholder block id.
                Dim nodData As ResultBuffer = MyCommands.GetNODData(db)
                If nodData IsNot Nothing Then
                    stampBlockId = CType(nodData.AsArray()(0).Value, ObjectId)
                    placeholderBlockId = CType(nodData.AsArray()(1).Value, ObjectId)
                End If
            End If

            ' ObjectId is a structure, so when db or nodData is Nothing both ids keep their
            ' default of Null and the block reference draws normally.
            If (stampBlockId = ObjectId.Null) Or (placeholderBlockId = ObjectId.Null) Then
                Return MyBase.WorldDraw(drawable, wd)
            End If

            Try

                If db IsNot Nothing Then
                    Using ts As Transaction = db.TransactionManager.StartOpenCloseTransaction()
                        Dim mySig As SigInfo = GetSigInfo(db, wd.Context.IsPlotGeneration)
                        If mySig Is Nothing Then
                            ' No verified signature was found, so the placeholder replaces the
                            ' stamp. It is created at the origin because the Finally block gives
                            ' it the overruled reference's transform.
                            brThumb = New BlockReference(New Point3d(0, 0, 0), placeholderBlockId)
                        Else
                            'Draw block with stamp instance
                            brThumb = New BlockReference(New Point3d(0, 0, 0), stampBlockId)
                            Dim block As BlockTableRecord = _
                                DirectCast(ts.GetObject(stampBlockId, OpenMode.ForRead), BlockTableRecord)
                            ' Only the stamp path draws attribute text; the placeholder is drawn
                            ' as its block alone.
                            If block.HasAttributeDefinitions Then
                                For Each objId As ObjectId In block
                                    If objId.ObjectClass = RXObject.GetClass(GetType(AttributeDefinition)) Then
                                        Dim attDef As AttributeDefinition = _
                                            DirectCast(ts.GetObject(objId, OpenMode.ForRead), AttributeDefinition)
                                        ' Transient reference: it is only drawn, never added to
                                        ' the database, and disposed when the Using block ends.
                                        Using attRef As New AttributeReference
                                            With attRef
                                                .SetDatabaseDefaults()
                                                ' Using the overruled reference's transform makes
                                                ' the text follow its insertion point, scale and
                                                ' rotation.
                                                .SetAttributeFromBlock(attDef, myBlockReference.BlockTransform)
                                            End With

                                            Dim bDontRender As Boolean = False
                                            With mySig
                                                ' Tags must match exactly and are case-sensitive;
                                                ' for example "CertIssuer" falls to Case Else and is
                                                ' not drawn. CERTSUBJECT shows certX500, and no tag
                                                ' shows certSubject.
                                                Select Case attDef.Tag
                                                    Case "CERTISSUER"
                                                        attRef.TextString = .certIssuer

                                                    Case "CERTEMAIL"
                                                        attRef.TextString = .certEmail

                                                    Case "CERTSN"
                                                        attRef.TextString = .certSN

                                                    Case "CERTSUBJECT"
                                                        attRef.TextString = .certX500

                                                    Case "CERTCOMMENT"
                                                        attRef.TextString = .certComment

                                                    Case "CERTNOTBEFORE"
                                                        attRef.TextString = AdskTimeToString(.certNotBefore)

                                                    Case "CERTEXPIRES"
                                                        attRef.TextString = AdskTimeToString(.certExpires)

                                                    Case "CERTTIMESERVER"
                                                        attRef.TextString = .certTimeServer

                                                    Case "CERTTIMESTAMP"
                                                        attRef.TextString = AdskTimeToString(.certTimeStamp)

                                                    Case Else
                                                        ' Attribute definitions with unknown tags are
                                                        ' skipped, so the stamp block may hold other
                                                        ' attributes that never appear.
                                                        bDontRender = True
                                                End Select
                                            End With
                                            If Not bDontRender And Not attRef Is Nothing Then
                                                attRef.WorldDraw(wd)
                                            End If
                                        End Using
                                    End If
                                Next
                            End If
                        End If
                        ts.Commit()
                    End Using
                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Finally
                ' Runs after success or an AutoCAD exception. Whichever reference was created
                ' before any failure is drawn; if none was, the reference draws normally and the
                ' result comes from the base.
                If Not brThumb Is Nothing Then
                    With brThumb
                        .SetDatabaseDefaults()
                        ' On the stamp path this runs after the attribute text has been drawn, so
                        ' the block geometry is emitted after its text.
                        .BlockTransform = myBlockReference.BlockTransform
                        .WorldDraw(wd)
                    End With
                    ' The temporary reference is disposed because it was only needed for this
                    ' draw.
                    brThumb.Dispose()
                Else
                    brRes = MyBase.WorldDraw(drawable, wd)
                End If

            End Try

            Return brRes
        End Function

        ''' <summary>
        ''' Returns the certificate details only for a saved file whose signature both exists and
        ''' verifies. In every other case it returns Nothing, which selects the placeholder.
        ''' </summary>
        Private Function GetSigInfo(ByVal db As Database, ByVal isPlotting As Boolean) As SigInfo
            ' DBMOD is read through Application, so it comes from the current document rather than
            ' from db.
            Dim dbmod As Int16 = DirectCast(Application.GetSystemVariable("DBMOD"), Int16)
            Dim dbModProxyed As Boolean = DBMODProxy(db)
            ' The signature is checked against the file on disk, so a drawing changed since saving
            ' shows the placeholder. The exception is while DBMODProxy reports the plot flag.
            If dbmod <> 0 And dbModProxyed Then
                Return Nothing
            End If

            Dim isSigned As Int32
            ' An unsaved drawing has an empty Filename and gets Nothing.
            If db.Filename <> "" Then
                Dim sig As AdskSignDWG = New AdskSignDWG
                ' Any nonzero isSigned counts as signed.
                sig.IsFileSigned(db.Filename, Nothing, isSigned)
                If isSigned Then
                    Dim isValid As Int32 = 0
                    Try
                        ' A COMException during verification is treated the same as an invalid
                        ' signature.
                        sig.VerifySign(db.Filename, Nothing, isValid)
                    Catch ex As COMException
                        isValid = 0
                    End Try
                    If isValid Then

                        Dim mySig As New SigInfo()

                        ' The certificate fields are filled through by-reference arguments
                        ' straight into the new SigInfo.
                        sig.ExtractSignatureInfo(db.Filename, Nothing, mySig.certSubject, mySig.certIssuer, _
                                mySig.certEmail, mySig.certSN, mySig.certX500, _
                                mySig.certComment, mySig.certNotBefore, mySig.certExpires, _
                                mySig.certTimeServer, mySig.certTimeStamp)
                        ' Validate must run before drawing, because the stamp assigns these
                        ' strings directly to attribute text.
                        mySig.Validate()
                        Return mySig

                    End If
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns False only when db has a document whose UserData holds the DictName key, which
        ''' MyPlugin sets while a plot command is running.
        ''' </summary>
        Private Function DBMODProxy(ByVal db As Database) As Boolean
            Dim doc As Document = Application.DocumentManager.GetDocument(db)
            If doc IsNot Nothing AndAlso doc.UserData.Contains(MyCommands.DictName) Then
                Return False
            Else
                Return True
            End If
        End Function
#End Region

#Region "Private Class"
        ''' <summary>
        ''' Holds the certificate details that WorldDraw writes into the stamp attributes.
        ''' </summary>
        Private Class SigInfo
            Public certSubject As String
            Public certIssuer As String
            Public certEmail As String
            Public certSN As String
            Public certX500 As String
            Public certComment As String
            Public certTimeServer As String
            Public certNotBefore As AdskSystemTime
            Public certExpires As AdskSystemTime
            Public certTimeStamp As AdskSystemTime

            ''' <summary>
            ''' Only the string fields get a default; the time fields may stay Nothing, which
            ''' AdskTimeToString turns into "&lt;Not set&gt;".
            ''' </summary>
            Public Sub Validate()
                If Me.certSubject Is Nothing Then Me.certSubject = "<Not set>"
                If Me.certIssuer Is Nothing Then Me.certIssuer = "<Not set>"
                If Me.certEmail Is Nothing Then Me.certEmail = "<Not set>"
                If Me.certSN Is Nothing Then Me.certSN = "<Not set>"
                If Me.certX500 Is Nothing Then Me.certX500 = "<Not set>"
                If Me.certComment Is Nothing Then Me.certComment = "<Not set>"
                If Me.certTimeServer Is Nothing Then Me.certTimeServer = "<Not set>"
            End Sub

        End Class
#End Region

    End Class

End Class

''' <summary>
''' Loads the overrules once per session and keeps the per-document plot flag current through
''' document and command events.
''' </summary>
Public Class MyPlugin
    Implements IExtensionApplication

    'Class variables
    Private Shared WithEvents docs As DocumentCollection
    ''' <summary>
    ''' Assigning this WithEvents field moves the command handlers below onto the newly assigned
    ''' document.
    ''' </summary>
    Private Shared WithEvents thisDoc As Document
    Private mOverrules As DSOverruleBag
    Friend Shared ReadOnly Property OverruleClassType As Type
        Get
            Return mOverruleClassType
        End Get
    End Property
    Private Shared mOverruleClassType As Type = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference)

    '-------------------------------------------------------------------------
    '-- Implement Initialize & Terminate methods of IExtensionApplication
    '-------------------------------------------------------------------------
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize

        ' Sets the application up for demand loading before any overrule is created.
        Global.DigSigStamp.DemandLoading.RegistryUpdate.RegisterForDemandLoading()

        mOverruleClassType = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference)
        ' Guards against creating and registering a second bag if Initialize runs again.
        If mOverrules Is Nothing Then
            mOverrules = New DSOverruleBag(RXObject.GetClass(OverruleClassType))
            'Establish event handlers 
            docs = Application.DocumentManager
            ' Attaches the command handlers to the document active at load time; later documents
            ' are picked up in docs_DocumentActivated.
            thisDoc = docs.MdiActiveDocument
        End If
    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
        ' Clearing the WithEvents fields detaches the document and command handlers.
        docs = Nothing
        thisDoc = Nothing
    End Sub

    '-------------------------------------------------------------------------
    '-- Document event handlers
    '-------------------------------------------------------------------------
    Private Shared Sub docs_DocumentActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs) Handles docs.DocumentActivated
        ' Retargets the command handlers to the document that just became active.
        thisDoc = e.Document
    End Sub

    Private Shared Sub thisDoc_CommandWillStart(ByVal sender As Object, ByVal e As CommandEventArgs) Handles thisDoc.CommandWillStart
        Dim dbmod As Int16 = DirectCast(Application.GetSystemVariable("DBMOD"), Int16)
        ' For PLOT or PUBLISH the flag is added only when the drawing is unmodified, and any
        ' leftover flag is removed otherwise. Hashtable.Add needs the key to be absent, which the
        ' end, cancel and fail handlers ensure.
        If e.GlobalCommandName = "PLOT" Or _
           e.GlobalCommandName = "PUBLISH" Then
            'When printing, check if DBMOD is off
            If dbmod = 0 Then
                'If yes, flag the document with valid data
                thisDoc.UserData.Add(MyCommands.DictName, 0)
            Else
                If thisDoc.UserData.Contains(MyCommands.DictName) Then
                    thisDoc.UserData.Remove(MyCommands.DictName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any cancelled command clears the flag, so it never outlives a plot.
    ''' </summary>
    Private Shared Sub thisDoc_CommandCancelled(ByVal sender As Object, ByVal e As CommandEventArgs) Handles thisDoc.CommandCancelled
        If thisDoc.UserData.Contains(MyCommands.DictName) Then
            thisDoc.UserData.Remove(MyCommands.DictName)
        End If
    End Sub

    ''' <summary>
    ''' Clears the flag when any command ends, which limits it to the plot command that set it.
    ''' </summary>
    Private Shared Sub thisDoc_CommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs) Handles thisDoc.CommandEnded
        If thisDoc.UserData.Contains(MyCommands.DictName) Then
            thisDoc.UserData.Remove(MyCommands.DictName)
        End If
    End Sub

    ''' <summary>
    ''' A failed command clears the flag the same way as a cancelled or ended one.
    ''' </summary>
    Private Shared Sub thisDoc_CommandFailed(ByVal sender As Object, ByVal e As CommandEventArgs) Handles thisDoc.CommandFailed
        If thisDoc.UserData.Contains(MyCommands.DictName) Then
            thisDoc.UserData.Remove(MyCommands.DictName)
        End If
    End Sub

End Class
