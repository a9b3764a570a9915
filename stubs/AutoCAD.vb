' Stand-in for AutoCAD's managed API: a plain in-memory drawing with only the members that the
' plug-in calls. No rotation or scale; a block's transform is a displacement.

Namespace Autodesk.AutoCAD.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly GlobalName As String
        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class RXClass
        Public Shared Operator =(ByVal a As RXClass, ByVal b As RXClass) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As RXClass, ByVal b As RXClass) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class RXObject
        Private Shared ReadOnly Classes As New Dictionary(Of Type, RXClass)
        Public Shared Function GetClass(ByVal type As Type) As RXClass
            If Not Classes.ContainsKey(type) Then Classes(type) = New RXClass()
            Return Classes(type)
        End Function
    End Class

    ''' <summary>The overrule registry and the host's draw dispatch.</summary>
    Public Class Overrule
        Private Shared ReadOnly Registered As New List(Of KeyValuePair(Of RXClass, Overrule))
        Public Shared Property Overruling As Boolean
        Private Filter As String

        Public Shared Sub AddOverrule(ByVal cls As RXClass, ByVal rule As Overrule, ByVal addAtHead As Boolean)
            Registered.Insert(If(addAtHead, 0, Registered.Count), New KeyValuePair(Of RXClass, Overrule)(cls, rule))
        End Sub

        Public Shared Sub RemoveOverrule(ByVal cls As RXClass, ByVal rule As Overrule)
            Registered.RemoveAll(Function(entry) entry.Key = cls AndAlso entry.Value Is rule)
        End Sub

        Public Sub SetExtensionDictionaryEntryFilter(ByVal key As String)
            Filter = key
        End Sub

        Public Sub Dispose()
        End Sub

        ''' <summary>Draws an entity through the first overrule that takes it, else as itself.</summary>
        Friend Shared Function Draw(ByVal entity As DBObject, ByVal wd As WorldDraw) As Boolean
            Dim extension As DBDictionary = entity.ExtensionDictionary.Target
            If Overruling And extension IsNot Nothing Then
                For Each entry In Registered
                    ' Matching compares exact runtime types, because each type gets its own
                    ' RXClass with no link to its parent, so an overrule registered for a base
                    ' class never reaches derived classes here, unlike AutoCAD, where it applies
                    ' to them too; only the first match runs, with no chain on to later overrules.
                    If entry.Key = RXObject.GetClass(entity.GetType()) AndAlso extension.Contains(entry.Value.Filter) Then
                        Return CType(entry.Value, DrawableOverrule).WorldDraw(entity, wd)
                    End If
                Next
            End If
            Return entity.WorldDraw(wd)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Friend Function TransformBy(ByVal m As Matrix3d) As Point3d
            Return New Point3d(X + m.X, Y + m.Y, Z)
        End Function
    End Structure

    ''' <summary>A displacement only.</summary>
    Public Structure Matrix3d
        Friend ReadOnly X, Y As Double
        Friend Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface
    Public Class Drawable
        Public Overridable Function WorldDraw(ByVal wd As WorldDraw) As Boolean
            Return True
        End Function
        Public Overridable Function SetAttributes(ByVal traits As DrawableTraits) As Integer
            Return 0
        End Function
    End Class

    Public Class DrawableTraits
    End Class

    Public Class Context
        Public Database As Database
        Public IsPlotGeneration As Boolean
    End Class

    ''' <summary>Where a drawing goes: one line a text, moved by Transform.</summary>
    Public Class WorldDraw
        Public ReadOnly Context As New Context()
        Friend Output As TextWriter
        Friend Transform As Matrix3d
    End Class

    Public Class DrawableOverrule
        Inherits Overrule
        Public Overridable Function WorldDraw(ByVal drawable As Drawable, ByVal wd As WorldDraw) As Boolean
            Return drawable.WorldDraw(wd)
        End Function
        Public Overridable Function SetAttributes(ByVal drawable As Drawable, ByVal traits As DrawableTraits) As Integer
            Return drawable.SetAttributes(traits)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode As Short
        HardPointerId = 340
    End Enum

    ''' <summary>Wraps the object it names; the default value is Null.</summary>
    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return RXObject.GetClass(Target.GetType())
            End Get
        End Property
        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator
        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(ByVal typeCode As Short, ByVal value As Object)
            Me.TypeCode = typeCode : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly Values() As TypedValue
        Public Sub New(ByVal ParamArray values() As TypedValue)
            Me.Values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return Values
        End Function
    End Class

    Public Class Database
        Public Filename As String = ""
        Public ReadOnly TransactionManager As New TransactionManager()
        Public ReadOnly BlockTableId As ObjectId = New BlockTable().ObjectId
        Public ReadOnly NamedObjectsDictionaryId As ObjectId = New DBDictionary().ObjectId
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
        Public Function StartOpenCloseTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    ''' <summary>Objects live in memory, so there is nothing to commit or roll back.</summary>
    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' The mode is ignored and the caller gets the object itself, so writing to an object
        ''' opened for read goes through here, whereas AutoCAD throws eNotOpenForWrite.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            If id = ObjectId.Null Then Throw New Autodesk.AutoCAD.Runtime.Exception("eNullObjectId")
            Return id.Target
        End Function
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObject
        Inherits Drawable
        Implements IDisposable
        Public ExtensionDictionary As ObjectId
        ''' <summary>
        ''' Every object gets a non-null id that wraps itself, even one never added to a database,
        ''' whereas in AutoCAD such an object has ObjectId.Null.
        ''' </summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            ExtensionDictionary = New DBDictionary().ObjectId
        End Sub
        ''' <summary>
        ''' Empty here, whereas AutoCAD sets layer, color, linetype and similar properties from the
        ''' working database's current settings.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly Entries As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Public Function Contains(ByVal key As String) As Boolean
            Return Entries.ContainsKey(key)
        End Function
        ''' <summary>
        ''' A missing key raises KeyNotFoundException here, whereas AutoCAD raises its own exception
        ''' with eKeyNotFound.
        ''' </summary>
        Public Function GetAt(ByVal key As String) As ObjectId
            Return Entries(key)
        End Function
        Public Function SetAt(ByVal key As String, ByVal value As DBObject) As ObjectId
            Entries(key) = value.ObjectId
            Return value.ObjectId
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject
        Public Data As ResultBuffer
    End Class

    Public Class BlockTable
        Inherits DBDictionary
        Public Function Has(ByVal name As String) As Boolean
            Return Contains(name)
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As ObjectId
            Get
                Return GetAt(name)
            End Get
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Entities As New List(Of ObjectId)
        Friend ReadOnly References As New List(Of ObjectId)
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Entities.Exists(Function(id) TypeOf id.Target Is AttributeDefinition)
            End Get
        End Property
        ''' <summary>
        ''' Both arguments are ignored and whatever References holds is returned, without AutoCAD's
        ''' search for nested references when directOnly is False.
        ''' </summary>
        Public Function GetBlockReferenceIds(ByVal directOnly As Boolean, ByVal forceValidity As Boolean) As ObjectId()
            Return References.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits DBObject
        Public Position As Point3d
        Public ReadOnly BlockTableRecord As ObjectId
        Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub
        Public Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position.X, Position.Y)
            End Get
            Set(ByVal value As Matrix3d)
                Position = New Point3d(value.X, value.Y, 0)
            End Set
        End Property
        ''' <summary>Draws the block's entities but its attribute definitions, moved by BlockTransform.</summary>
        Public Overrides Function WorldDraw(ByVal wd As WorldDraw) As Boolean
            Dim outer As Matrix3d = wd.Transform
            wd.Transform = New Matrix3d(outer.X + Position.X, outer.Y + Position.Y)
            For Each id As ObjectId In CType(BlockTableRecord.Target, BlockTableRecord)
                If Not TypeOf id.Target Is AttributeDefinition Then Overrule.Draw(id.Target, wd)
            Next
            wd.Transform = outer
            Return True
        End Function
    End Class

    Public Class DBText
        Inherits DBObject
        Public Position As Point3d
        Public TextString As String
        Public Overrides Function WorldDraw(ByVal wd As WorldDraw) As Boolean
            Dim p As Point3d = Position.TransformBy(wd.Transform)
            wd.Output.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "TEXT {0},{1} {2}", p.X, p.Y, TextString))
            Return True
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Tag As String
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Sub SetAttributeFromBlock(ByVal definition As AttributeDefinition, ByVal transform As Matrix3d)
            Position = definition.Position.TransformBy(transform)
            TextString = definition.TextString
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Current As New HostApplicationServices()
        ''' <summary>
        ''' A fixed key string, whereas AutoCAD returns the running product's own key.
        ''' </summary>
        Public ReadOnly UserRegistryProductRootKey As String = "Software\Autodesk\AutoCAD\R20.1\ACAD-F001:409"
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        Cancel
        OK
    End Enum

    Public Class PromptResult
        Public Status As PromptStatus
        Public StringResult As String
    End Class

    Public Class Editor
        ''' <summary>Reads the host's next input line; it goes into the drawing's journal.</summary>
        Public Function GetString(ByVal prompt As String) As PromptResult
            Console.Write(prompt)
            ' The whole line, spaces included, becomes the answer, whereas AutoCAD's GetString
            ' ends input at a space unless AllowSpaces is set; end of input counts as a cancel.
            Dim answer As String = If(Host.Input.ReadLine(), "*Cancel*")
            Application.DocumentManager.MdiActiveDocument.Journal.Add(answer)
            If answer = "*Cancel*" Then
                Host.Cancelled = True
                Return New PromptResult With {.Status = PromptStatus.Cancel}
            End If
            Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = answer}
        End Function
        Public Sub WriteMessage(ByVal message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Application
        Public Shared Property DocumentManager As New DocumentCollection()
        ''' <summary>Only DBMOD is kept: the active document's, as an Int16.</summary>
        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            Return DocumentManager.MdiActiveDocument.Dbmod
        End Function
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public Document As Document
    End Class

    Public Class DocumentCollection
        Private ReadOnly Documents As New List(Of Document)
        Public Event DocumentActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return Documents.LastOrDefault()
            End Get
        End Property
        Public Function GetDocument(ByVal db As Database) As Document
            Return Documents.Find(Function(doc) doc.Database Is db)
        End Function
        Friend Sub Activate(ByVal doc As Document)
            Documents.Add(doc)
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs With {.Document = doc})
        End Sub
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs
        Public GlobalCommandName As String
    End Class

    Public Class Document
        Public ReadOnly Database As New Database()
        Public ReadOnly Editor As New Editor()
        Public ReadOnly UserData As New Hashtable()
        Friend Dbmod As Short
        Friend ReadOnly Journal As New List(Of String)
        Public Event CommandWillStart(ByVal sender As Object, ByVal e As CommandEventArgs)
        Public Event CommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs)
        Public Event CommandCancelled(ByVal sender As Object, ByVal e As CommandEventArgs)
        Public Event CommandFailed(ByVal sender As Object, ByVal e As CommandEventArgs)

        Friend Sub OnCommand(ByVal stage As String, ByVal name As String)
            Dim e As New CommandEventArgs With {.GlobalCommandName = name}
            Select Case stage
                Case "start" : RaiseEvent CommandWillStart(Me, e)
                Case "cancel" : RaiseEvent CommandCancelled(Me, e)
                Case "fail" : RaiseEvent CommandFailed(Me, e)
                Case Else : RaiseEvent CommandEnded(Me, e)
            End Select
        End Sub
    End Class
End Namespace
