' Stand-in for the CAD program's drawing database API (Teigha.DatabaseServices, Teigha.Runtime):
' a plain in-memory drawing with only what the plug-in reads and writes. Objects get their
' ObjectId when they are added to the drawing; a Transaction is a plain view on it, with no undo.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.Runtime

    Public Class RXObject
        ''' <summary>Copies the settings that a subclass holds from Source.</summary>
        Public Overridable Sub CopyFrom(Source As RXObject)
            Throw New NotSupportedException()
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(GlobalName As String)
            Me.GlobalName = GlobalName
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(Target As DBObject)
            Me.Target = Target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property

        ' The stand-in erases nothing.
        Public ReadOnly Property IsErased As Boolean
            Get
                Return False
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObject
        Inherits RXObject

        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property Database As Database

        ' Gives the object its id in Db; called by the container that it is added to.
        Friend Function AddTo(Db As Database) As ObjectId
            _ObjectId = New ObjectId(Me)
            _Database = Db
            Return _ObjectId
        End Function

        ''' <summary>A copy that is in no drawing.</summary>
        Public Overridable Function Clone() As Object
            Dim copy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            copy._ObjectId = New ObjectId()
            copy._Database = Nothing
            Return copy
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' Mode is ignored and a null id gives Nothing here. The CAD API throws for a null id and
        ''' for changes to an object that was not opened ForWrite.
        ''' </summary>
        Public Function GetObject(Id As ObjectId, Mode As OpenMode) As DBObject
            Return Id.Target
        End Function

        ' An object is in the drawing once it is added: nothing is left to do here.
        Public Sub AddNewlyCreatedDBObject(Obj As DBObject, Add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Disposing without Commit undoes nothing here, because every change is made on the
        ''' objects at once. In the CAD API, disposing a transaction that was not committed aborts
        ''' it and rolls its changes back.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Class Database
        Public Property Filename As String = ""
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LayoutDictionaryId As ObjectId
        Public ReadOnly Property PlotSettingsDictionaryId As ObjectId
        Public Property Clayer As ObjectId

        Public Sub New()
            Dim layers As New LayerTable()
            _BlockTableId = New BlockTable().AddTo(Me)
            _LayerTableId = layers.AddTo(Me)
            _LayoutDictionaryId = New DBDictionary().AddTo(Me)
            _PlotSettingsDictionaryId = New DBDictionary().AddTo(Me)
            Clayer = layers.Add(New LayerTableRecord With {.Name = "0"})
            AddLayout("Model")
            AddLayout("Layout1")
        End Sub

        ''' <summary>Adds a layout on a block table record of its own; a name that exists throws.</summary>
        Friend Function AddLayout(Name As String) As ObjectId
            Dim blocks As BlockTable = BlockTableId.Target
            Dim layout As New Layout(Name = "Model") With {.LayoutName = Name}
            DirectCast(LayoutDictionaryId.Target, DBDictionary).Entries.Add(Name, layout.AddTo(Me))
            Dim space As New BlockTableRecord With {.Name = If(layout.ModelType, BlockTableRecord.ModelSpace, "*Paper_Space" & blocks.Records.Count)}
            layout.BlockTableRecordId = blocks.Add(space)
            Return layout.ObjectId
        End Function
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    ''' <summary>Records by name, case ignored.</summary>
    Public Class SymbolTable
        Inherits DBObject

        Friend ReadOnly Records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Public Function Add(Record As SymbolTableRecord) As ObjectId
            Records.Add(Record.Name, Record.AddTo(Database))
            Return Record.ObjectId
        End Function

        Public Function Has(Name As String) As Boolean
            Return Records.ContainsKey(Name)
        End Function

        Default Public ReadOnly Property Item(Name As String) As ObjectId
            Get
                Return Records(Name)
            End Get
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly Entities As New List(Of ObjectId)

        ''' <summary>Adds Entity to this block, on the current layer unless it has one.</summary>
        Public Sub AppendEntity(Entity As Entity)
            ' This is a Sub here, unlike the CAD API, where AppendEntity returns the new ObjectId.
            Entities.Add(Entity.AddTo(Database))
            If Not Entity.LayerId.IsValid Then Entity.LayerId = Database.Clayer
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.GetEnumerator()
        End Function

        Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Entries As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' This is a Sub here, unlike the CAD API, where SetAt returns the ObjectId of the added
        ''' object.
        ''' </summary>
        Public Sub SetAt(Key As String, Value As DBObject)
            Entries(Key) = Value.AddTo(Database)
        End Sub

        ''' <summary>Yields a DBDictionaryEntry for each entry.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.Select(Function(e) New DBDictionaryEntry(e.Key, e.Value)).GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(Key As String, Value As ObjectId)
            Me.Key = Key
            Me.Value = Value
        End Sub
    End Structure

    Public Class PlotSettings
        Inherits DBObject

        Public ReadOnly Property ModelType As Boolean
        Public Property PlotSettingsName As String = ""
        Public Property PlotConfigurationName As String = ""
        Public Property PlotPaperSize As Point2d

        Public Sub New(ModelType As Boolean)
            _ModelType = ModelType
        End Sub

        ''' <summary>Copies the plot settings of Source, a page setup or a layout.</summary>
        Public Overrides Sub CopyFrom(Source As RXObject)
            Dim settings As PlotSettings = DirectCast(Source, PlotSettings)
            PlotSettingsName = settings.PlotSettingsName
            PlotConfigurationName = settings.PlotConfigurationName
            PlotPaperSize = settings.PlotPaperSize
        End Sub
    End Class

    Public Class Layout
        Inherits PlotSettings

        Public Property LayoutName As String = ""
        Public Property BlockTableRecordId As ObjectId

        Friend Sub New(ModelType As Boolean)
            MyBase.New(ModelType)
        End Sub
    End Class

    ''' <summary>Works on the active document's drawing.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager()

        Public Function CreateLayout(Name As String) As ObjectId
            Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.AddLayout(Name)
        End Function

        ''' <summary>
        ''' Setting this only stores the name in this stub. In the CAD API it switches the drawing
        ''' to that layout, and a name with no layout fails.
        ''' </summary>
        Public Property CurrentLayout As String = "Model"
    End Class

    Public Class Entity
        Inherits DBObject

        Public Property LayerId As ObjectId

        ''' <summary>
        ''' Layer is read-only here, unlike the CAD API, where setting Layer by name moves the
        ''' entity to that layer.
        ''' </summary>
        Public ReadOnly Property Layer As String
            Get
                Return DirectCast(LayerId.Target, LayerTableRecord).Name
            End Get
        End Property

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New InvalidOperationException("The entity has no extents.")
            End Get
        End Property
    End Class

    Public Class Line
        Inherits Entity

        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New(StartPoint As Point3d, EndPoint As Point3d)
            Me.StartPoint = StartPoint
            Me.EndPoint = EndPoint
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around({StartPoint, EndPoint})
            End Get
        End Property
    End Class

    Public Class DBText
        Inherits Entity

        Public Property TextString As String = ""
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String = ""
    End Class

    ''' <summary>Yields the ObjectId of each attribute.</summary>
    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly Owner As BlockReference
        Private ReadOnly Items As New List(Of ObjectId)

        Friend Sub New(Owner As BlockReference)
            Me.Owner = Owner
        End Sub

        ''' <summary>Gives Attribute its id in the drawing of the block reference that it is added to.</summary>
        Public Sub AppendAttribute(Attribute As AttributeReference)
            Items.Add(Attribute.AddTo(Owner.Database))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property Position As Point3d
        ''' <summary>Radians, counter-clockwise about the Z axis through Position.</summary>
        Public Property Rotation As Double
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(Position As Point3d, BlockTableRecord As ObjectId)
            Me.Position = Position
            Me.BlockTableRecord = BlockTableRecord
            _AttributeCollection = New AttributeCollection(Me)
        End Sub

        ' An ordinary block is its own dynamic block definition.
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return BlockTableRecord
            End Get
        End Property

        ''' <summary>
        ''' Only Position and Rotation follow Transform here: any scaling is dropped and the
        ''' attribute references stay where they are. In the CAD API, scale factors and attributes
        ''' are transformed with the reference.
        ''' </summary>
        Public Sub TransformBy(Transform As Matrix3d)
            Dim direction As Point3d = New Point3d(Position.X + Math.Cos(Rotation), Position.Y + Math.Sin(Rotation), Position.Z).TransformBy(Transform)
            Position = Position.TransformBy(Transform)
            Rotation = Math.Atan2(direction.Y - Position.Y, direction.X - Position.X)
        End Sub

        ''' <summary>The box around the definition's entities, turned and moved as this reference is.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim c As Double = Math.Cos(Rotation), s As Double = Math.Sin(Rotation)
                Dim corners As New List(Of Point3d)
                For Each id As ObjectId In DirectCast(BlockTableRecord.Target, BlockTableRecord)
                    Dim box As Extents3d = DirectCast(id.Target, Entity).GeometricExtents
                    For Each x As Double In {box.MinPoint.X, box.MaxPoint.X}
                        For Each y As Double In {box.MinPoint.Y, box.MaxPoint.Y}
                            For Each z As Double In {box.MinPoint.Z, box.MaxPoint.Z}
                                corners.Add(New Point3d(Position.X + c * x - s * y, Position.Y + s * x + c * y, Position.Z + z))
                            Next
                        Next
                    Next
                Next
                Return Extents3d.Around(corners)
            End Get
        End Property

        ''' <summary>A copy in no drawing, whose attributes are copies too.</summary>
        Public Overrides Function Clone() As Object
            Dim copy As BlockReference = DirectCast(MyBase.Clone(), BlockReference)
            copy._AttributeCollection = New AttributeCollection(copy)
            For Each id As ObjectId In AttributeCollection
                copy.AttributeCollection.AppendAttribute(DirectCast(id.Target.Clone(), AttributeReference))
            Next
            Return copy
        End Function
    End Class

    Public Class Viewport
        Inherits Entity

        Public Property Width As Double
        Public Property Height As Double
        Public Property CenterPoint As Point3d
        Public Property [On] As Boolean
        Public Property ViewDirection As Vector3d
        Public Property ViewTarget As Point3d
        Public Property ViewCenter As Point2d
        Public Property TwistAngle As Double
        Public Property CustomScale As Double
        Public Property Locked As Boolean
    End Class

End Namespace
