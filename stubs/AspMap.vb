' Stand-in for AspMap, the commercial map component (which can't be had here): just the members
' that Default.aspx.vb and MapLib.vb call. Layers are read from shapefiles with
' NetTopologySuite.IO.Esri.Shapefile and searched, zoomed and measured for real; the renderer is
' blank: SaveImage writes an image of the back colour only, and labels, symbols, callouts,
' DrawRectangle and DrawString draw nothing. Map coordinates have Y growing upward.
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports G = NetTopologySuite.Geometries
Imports NF = NetTopologySuite.Features
Imports SD = System.Drawing

Namespace Global.AspMap

    Public Enum MeasureUnit
        miUnitFeet
        Miles
    End Enum

    Public Enum PointStyle
        miPointStyleCircle
    End Enum

    Public Enum SearchMethod
        miSearchShape
        IntersectSearch
    End Enum

    ' Numbered as the NTS geometry dimension of the layer's shapes.
    Public Enum LayerType
        PointLayer = 0
        LineLayer = 1
        RegionLayer = 2
    End Enum

    Public Enum ImageFormat
        GifFormat
    End Enum

    Public Enum DrawingUnits
        MapUnits
        PixelUnits
    End Enum

    Public Enum CompassDirection
        North
        NorthEast
        East
        SouthEast
        South
        SouthWest
        West
        NorthWest
    End Enum

    Public Class Point
        Public Property X As Double
        Public Property Y As Double

        Public Sub New()
        End Sub

        Friend Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Class

    Public Class Rectangle
        Public Property Left As Double
        Public Property Top As Double
        Public Property Right As Double
        Public Property Bottom As Double

        Public Sub New()
        End Sub

        Friend Sub New(ByVal l As Double, ByVal t As Double, ByVal r As Double, ByVal b As Double)
            Left = l : Top = t : Right = r : Bottom = b
        End Sub

        Friend Sub New(ByVal e As G.Envelope)
            Me.New(e.MinX, e.MaxY, e.MaxX, e.MinY)
        End Sub

        Public ReadOnly Property Center As Point
            Get
                Return New Point((Left + Right) / 2, (Top + Bottom) / 2)
            End Get
        End Property
    End Class

    Public Class Symbol
        Public Property LineStyle As Integer
        Public Property LineColor As Integer
        Public Property InnerColor As Integer
        Public Property FillColor As Integer
        Public Property Size As Double = 6
        Public Property PointStyle As PointStyle
    End Class

    Public Class Font
        Public Property Size As Double = 10
        Public Property Color As Integer
        Public Property Outline As Boolean

        Public Function GetStringWidth(ByVal text As String) As Integer
            Return CInt(Math.Ceiling(Measure(text).Width))
        End Function

        Public Function GetStringHeight(ByVal text As String) As Integer
            Return CInt(Math.Ceiling(Measure(text).Height))
        End Function

        Private Function Measure(ByVal text As String) As SD.SizeF
            Using bmp As New SD.Bitmap(1, 1), g = SD.Graphics.FromImage(bmp), f As New SD.Font(SD.FontFamily.GenericSansSerif, CSng(Size))
                Return g.MeasureString(text, f)
            End Using
        End Function
    End Class

    Public Class Feature
        Public Property Value As Object
    End Class

    ' The blank renderer draws nothing, so what Add gives is kept by its caller alone.
    Public Class Renderer
        Public Function Add() As Feature
            Return New Feature
        End Function
    End Class

    Public Class Callout
        Public Property X As Double
        Public Property Y As Double
        Public Property Text As String
        Public Property Font As New Font
    End Class

    ' The blank renderer draws nothing, so what Add gives is kept by its caller alone.
    Public Class Callouts
        Public Function Add() As Callout
            Return New Callout
        End Function
    End Class

    ' Never made by the stand-in, which reads no projections; a system knows its unit only.
    Public Class CoordinateSystem
        Public Property Unit As MeasureUnit

        ' Takes a point given in cs's unit into this system's unit.
        Public Function TransformPoint(ByVal cs As CoordinateSystem, ByVal x As Double, ByVal y As Double) As Point
            Dim f = Map.Inches(cs.Unit) / Map.Inches(Unit)
            Return New Point(x * f, y * f)
        End Function
    End Class

    Public Class DynamicPoints
        Friend ReadOnly Features As New List(Of NF.IFeature)

        Public Sub AddPoint(ByVal x As Double, ByVal y As Double, ByVal label As String, ByVal value As Object)
            Dim t As New NF.AttributesTable
            t.Add("LABEL", label)
            t.Add("VALUE", value)
            Features.Add(New NF.Feature(Layer.Factory.CreatePoint(New G.Coordinate(x, y)), t))
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly _layer As Layer
        Private ReadOnly _rows As List(Of Integer)
        Private _pos As Integer

        Friend Sub New(ByVal layer As Layer, ByVal rows As List(Of Integer))
            _layer = layer
            _rows = rows
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _pos >= _rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            _pos = 0
        End Sub

        Public Sub MoveNext()
            _pos += 1
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _layer.FieldCount
            End Get
        End Property

        Public ReadOnly Property FieldName(ByVal index As Integer) As String
            Get
                Return _layer.FieldName(index)
            End Get
        End Property

        ' index is the field's number or its name.
        Public ReadOnly Property FieldValue(ByVal index As Object) As Object
            Get
                If TypeOf index Is String Then index = _layer.FieldIndex(index)
                Return _layer.Value(_rows(_pos), CInt(index))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                Return FieldValue(index)
            End Get
        End Property

        Public ReadOnly Property RecordExtent As Rectangle
            Get
                Return New Rectangle(_layer.Features(_rows(_pos)).Geometry.EnvelopeInternal)
            End Get
        End Property
    End Class

    Public Class Layer
        Friend Shared ReadOnly Factory As New G.GeometryFactory()
        Friend ReadOnly Features As List(Of NF.IFeature)
        Private ReadOnly _names As String()
        ' The relate: the layer's field number, the related rows and the column matched to it.
        Private _relField As Integer
        Private _relRows As DataTable
        Private _relColumn As String

        Friend Sub New(ByVal name As String, ByVal features As IEnumerable(Of NF.IFeature))
            Me.Name = name
            Me.Features = features.ToList()
            _names = If(Me.Features.Count = 0, New String() {}, Me.Features(0).Attributes.GetNames())
            If Me.Features.Count > 0 Then LayerType = CType(Me.Features(0).Geometry.Dimension, LayerType)
        End Sub

        Public Property Name As String
        Public ReadOnly Property LayerType As LayerType
        Public Property MaxScale As Double
        Public Property LabelField As String
        Public Property LabelFont As New Font
        Public Property ShowLabels As Boolean
        Public Property Symbol As New Symbol
        Public ReadOnly Property Renderer As New Renderer

        ' Always Nothing: the stand-in reads no projections.
        Public ReadOnly Property CoordinateSystem As CoordinateSystem

        ' Only the form FIELD = "value".
        Public Function SearchExpression(ByVal expression As String) As Recordset
            ' Other expressions throw ArgumentException in this stub, while AspMap's own
            ' SearchExpression also accepts other comparisons.
            Dim m = Regex.Match(expression, "^\s*(\w+)\s*=\s*""(.*)""\s*$")
            If Not m.Success Then Throw New ArgumentException("Unsupported search expression: " & expression)
            Dim i = FieldIndex(m.Groups(1).Value), v = m.Groups(2).Value
            Return Find(Function(r) CStr(Value(r, i)) = v)
        End Function

        ''' <summary>
        ''' The method argument is ignored in this stub, and every shape search is a plain
        ''' intersection test; in AspMap the SearchMethod chooses which spatial relation is tested.
        ''' </summary>
        Public Function SearchShape(ByVal pt As Point, ByVal method As SearchMethod) As Recordset
            Return Intersecting(Factory.CreatePoint(New G.Coordinate(pt.X, pt.Y)))
        End Function

        Public Function SearchShape(ByVal rect As Rectangle, ByVal method As SearchMethod) As Recordset
            Return Intersecting(Factory.ToGeometry(New G.Envelope(rect.Left, rect.Right, rect.Top, rect.Bottom)))
        End Function

        Public Function SearchByDistance(ByVal pt As Point, ByVal distance As Double) As Recordset
            Dim p = Factory.CreatePoint(New G.Coordinate(pt.X, pt.Y))
            Return Find(Function(r) Features(r).Geometry.IsWithinDistance(p, distance))
        End Function

        ' From now on each record also carries rs's columns, from the first row whose relatedField
        ' equals the record's field (Nothing where no row does).
        Public Sub AddRelate(ByVal field As String, ByVal rs As ADODB.Recordset, ByVal relatedField As String)
            _relField = Array.FindIndex(_names, Function(n) String.Equals(n, field, StringComparison.OrdinalIgnoreCase))
            If _relField < 0 Then Throw New ArgumentException("No field " & field & " in layer " & Name)
            _relRows = rs.Rows
            _relColumn = relatedField
        End Sub

        Private Function Intersecting(ByVal g As G.Geometry) As Recordset
            Return Find(Function(r) Features(r).Geometry.Intersects(g))
        End Function

        Private Function Find(ByVal test As Func(Of Integer, Boolean)) As Recordset
            Return New Recordset(Me, Enumerable.Range(0, Features.Count).Where(test).ToList())
        End Function

        Friend Function FieldCount() As Integer
            Return _names.Length + If(_relRows Is Nothing, 0, _relRows.Columns.Count)
        End Function

        Friend Function FieldName(ByVal i As Integer) As String
            Return If(i < _names.Length, _names(i), _relRows.Columns(i - _names.Length).ColumnName)
        End Function

        Friend Function FieldIndex(ByVal name As String) As Integer
            For i = 0 To FieldCount() - 1
                If String.Equals(FieldName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New ArgumentException("No field " & name & " in layer " & Me.Name)
        End Function

        Friend Function Value(ByVal record As Integer, ByVal i As Integer) As Object
            If i < _names.Length Then Return Features(record).Attributes(_names(i))
            Dim key = CStr(Value(record, _relField))
            For Each row As DataRow In _relRows.Rows
                If Not IsDBNull(row(_relColumn)) AndAlso CStr(row(_relColumn)) = key Then
                    Dim v = row(i - _names.Length)
                    Return If(IsDBNull(v), Nothing, v)
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class Map
        Implements IDisposable

        ' Inches in a unit, by MeasureUnit.
        Friend Shared ReadOnly Inches As Double() = {12, 63360}
        Private Const EarthRadiusMetres As Double = 6371008.8
        Private ReadOnly _layers As New List(Of Layer)
        ' The extent as last set, Nothing for the full extent; Extent fits it to the image.
        Private _extent As Rectangle

        Public Property MapUnit As MeasureUnit = MeasureUnit.miUnitFeet
        Public Property Width As Integer = 320
        Public Property Height As Integer = 240
        Public Property BackColor As Integer = RGB(255, 255, 255)
        Public Property DrawingUnits As DrawingUnits = DrawingUnits.MapUnits
        Public Property ImageFormat As ImageFormat = ImageFormat.GifFormat
        Public ReadOnly Property Callouts As New Callouts

        ' Knows no keys: the call is kept, and nothing is locked or unlocked.
        Public Sub SetLicenseKey(ByVal key As String)
        End Sub

        Public Function AddLayer(ByVal path As String) As Boolean
            Try
                Dim name = IO.Path.GetFileNameWithoutExtension(path.Replace("\", "/"))
                _layers.Insert(0, New Layer(name, NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(path)))
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function AddLayer(ByVal points As DynamicPoints) As Boolean
            _layers.Insert(0, New Layer("DynamicPoints", points.Features))
            Return True
        End Function

        Public ReadOnly Property Layer(ByVal index As Integer) As Layer
            Get
                Return If(index >= 0 AndAlso index < _layers.Count, _layers(index), Nothing)
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal name As String) As Layer
            Get
                Return _layers.Find(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property LayerCount As Integer
            Get
                Return _layers.Count
            End Get
        End Property

        ' layer is the layer's index or its name.
        Public Function IsLayerVisible(ByVal layer As Object) As Boolean
            Dim l = If(TypeOf layer Is String, Me.Layer(CStr(layer)), Me.Layer(CInt(layer)))
            Return l IsNot Nothing AndAlso (l.MaxScale <= 0 OrElse MapScale <= l.MaxScale)
        End Function

        ' A copy: the extent as set (or the layers' full extent), widened about its centre on its
        ' shorter side to the image's proportions.
        Public Property Extent As Rectangle
            Get
                Dim r = If(_extent, FullExtent())
                Dim cx = (r.Left + r.Right) / 2, cy = (r.Top + r.Bottom) / 2
                Dim w = Math.Abs(r.Right - r.Left), h = Math.Abs(r.Top - r.Bottom)
                If w * Height < h * Width Then w = h * Width / Height Else h = w * Height / Width
                Return New Rectangle(cx - w / 2, cy + h / 2, cx + w / 2, cy - h / 2)
            End Get
            Set(ByVal value As Rectangle)
                _extent = New Rectangle(value.Left, value.Top, value.Right, value.Bottom)
            End Set
        End Property

        Private Function FullExtent() As Rectangle
            Dim env As New G.Envelope()
            For Each l In _layers
                For Each f In l.Features
                    env.ExpandToInclude(f.Geometry.EnvelopeInternal)
                Next
            Next
            Return If(env.IsNull, New Rectangle(), New Rectangle(env))
        End Function

        Public Sub ZoomFull()
            _extent = Nothing
        End Sub

        Public Sub ZoomIn(ByVal pt As Point)
            Zoom(pt, 0.5)
        End Sub

        Public Sub ZoomOut(ByVal pt As Point)
            Zoom(pt, 2)
        End Sub

        Public Sub CenterAt(ByVal pt As Point)
            Zoom(pt, 1)
        End Sub

        Private Sub Zoom(ByVal pt As Point, ByVal factor As Double)
            Dim e = Extent
            Dim w = (e.Right - e.Left) * factor / 2, h = (e.Top - e.Bottom) * factor / 2
            _extent = New Rectangle(pt.X - w, pt.Y + h, pt.X + w, pt.Y - h)
        End Sub

        ' From image pixels, (0, 0) at the top left and y down.
        Public Function ToMapPoint(ByVal x As Double, ByVal y As Double) As Point
            Dim e = Extent
            Return New Point(e.Left + x * (e.Right - e.Left) / Width, e.Top - y * (e.Top - e.Bottom) / Height)
        End Function

        Public Function ToMapDistance(ByVal pixels As Double) As Double
            Dim e = Extent
            Return pixels * (e.Right - e.Left) / Width
        End Function

        ' The extent's ground width in inches over the image's width in inches at 96 pixels an inch.
        Public ReadOnly Property MapScale As Double
            Get
                Dim e = Extent
                Return (e.Right - e.Left) * Inches(MapUnit) / (Width / 96)
            End Get
        End Property

        Public Function ConvertDistance(ByVal value As Double, ByVal fromUnit As MeasureUnit, ByVal toUnit As MeasureUnit) As Double
            Return value * Inches(fromUnit) / Inches(toUnit)
        End Function

        ' The arc, in degrees, that the ground distance between the points spans on the earth.
        Public Function ConvertDegrees(ByVal pt1 As Point, ByVal pt2 As Point) As Double
            Dim d = Math.Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2)
            Return d * Inches(MapUnit) * 0.0254 / EarthRadiusMetres * 180 / Math.PI
        End Function

        ' Always Nothing: the stand-in reads no projections.
        Public ReadOnly Property CoordinateSystem As CoordinateSystem

        Public Sub DrawRectangle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal symbol As Symbol)
        End Sub

        Public Sub DrawString(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal font As Font)
        End Sub

        Public Function SaveImage(ByVal path As String) As Boolean
            Return SaveBlank(path, Width, Height, BackColor)
        End Function

        ' A GIF of the given size filled with an RGB colour; False when it can't be written.
        Friend Shared Function SaveBlank(ByVal path As String, ByVal w As Integer, ByVal h As Integer, ByVal color As Integer) As Boolean
            Try
                Using bmp As New SD.Bitmap(w, h)
                    Using g = SD.Graphics.FromImage(bmp)
                        g.Clear(SD.ColorTranslator.FromOle(color))
                    End Using
                    Using fs As New FileStream(path, FileMode.Create)
                        bmp.Save(fs, SD.Imaging.ImageFormat.Gif)
                    End Using
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _layers.Clear()
        End Sub
    End Class

    Public Class Legend
        Private Class Item
            Public Type As LayerType
            Public Text As String = ""
            Public Symbol As New Symbol
        End Class

        Private ReadOnly _items As New List(Of Item)

        Public Property Background As New Symbol With {.FillColor = RGB(255, 255, 255)}
        Public Property Font As New Font
        Public Property ImageFormat As ImageFormat = ImageFormat.GifFormat

        Public Sub insertitem(ByVal index As Integer)
            _items.Insert(index, New Item)
        End Sub

        Public Property ItemType(ByVal index As Integer) As LayerType
            Get
                Return _items(index).Type
            End Get
            Set(ByVal value As LayerType)
                _items(index).Type = value
            End Set
        End Property

        Public Property ItemText(ByVal index As Integer) As String
            Get
                Return _items(index).Text
            End Get
            Set(ByVal value As String)
                _items(index).Text = value
            End Set
        End Property

        Public Property ItemSymbol(ByVal index As Integer) As Symbol
            Get
                Return _items(index).Symbol
            End Get
            Set(ByVal value As Symbol)
                _items(index).Symbol = value
            End Set
        End Property

        ' A 24-pixel symbol box and the widest text, with 6-pixel margins.
        Public ReadOnly Property Width As Integer
            Get
                Return 42 + _items.Select(Function(i) Font.GetStringWidth(i.Text)).DefaultIfEmpty(0).Max()
            End Get
        End Property

        ' A row of at least 20 pixels an item, with 6-pixel margins.
        Public ReadOnly Property Height As Integer
            Get
                Return 12 + _items.Sum(Function(i) Math.Max(20, Font.GetStringHeight(i.Text)))
            End Get
        End Property

        Public Function SaveImage(ByVal path As String) As Boolean
            Return Map.SaveBlank(path, Width, Height, Background.FillColor)
        End Function
    End Class

    Public Class Tools
        ' Deletes the folder's files last written longer ago than minutes; "" or the error's text.
        Public Function RemoveTempFiles(ByVal folder As String, ByVal minutes As Integer) As String
            Try
                For Each f In Directory.GetFiles(folder)
                    If File.GetLastWriteTime(f) < Now.AddMinutes(-minutes) Then File.Delete(f)
                Next
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Public Function GetUniqueString() As String
            Return Guid.NewGuid().ToString("N")
        End Function
    End Class

End Namespace
