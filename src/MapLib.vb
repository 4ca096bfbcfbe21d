Imports System
Imports System.Math
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls

Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports System.Web.Mail

Imports AspMap

Module MapLib

    Const tempImagePrefix As String = "temp_"

    ''' <summary>
    ''' Returns the index of the first visible layer, scanning from 0 upward, that has a feature at
    ''' the point, or -1 if none does. The matching records are passed back through recordset, which
    ''' is Nothing when there is no match.
    ''' </summary>
    Public Function IdentifyFeature(ByVal Map As Map, ByVal point As Point, ByRef recordset As AspMap.Recordset) As Object

        Dim dNewSearchRadius As Double
        IdentifyFeature = -1

        recordset = Nothing

        Dim rs As AspMap.Recordset = Nothing

        'Look for features at the map location
        For nLC As Integer = 0 To Map.LayerCount - 1

            If Map.IsLayerVisible(nLC) Then

                Dim layer As AspMap.Layer = Map.Layer(nLC)

                Dim PointInLayerUnit As Point = point
                ' The search area is the layer symbol size plus 4 pixels, turned into map
                ' distance. Example: symbol size 6 gives a 10-pixel span, so the radius used below
                ' is 5 pixels' worth.
                dNewSearchRadius = Map.ToMapDistance(layer.Symbol.Size + 4)

                If Not layer.CoordinateSystem Is Nothing And Not Map.CoordinateSystem Is Nothing Then
                    PointInLayerUnit = layer.CoordinateSystem.TransformPoint(Map.CoordinateSystem, point.X, point.Y)
                    ' The point and the radius are converted only when both coordinate systems are
                    ' set. Otherwise the map units are used for the layer as they are.
                    dNewSearchRadius = Map.ConvertDistance(dNewSearchRadius, Map.CoordinateSystem.Unit, layer.CoordinateSystem.Unit)
                End If

                Select Case layer.LayerType
                    Case AspMap.LayerType.PointLayer
                        rs = layer.SearchByDistance(PointInLayerUnit, dNewSearchRadius / 2)

                    Case AspMap.LayerType.LineLayer
                        Dim Rect As Rectangle = New Rectangle()
                        ' This builds a square with sides of dNewSearchRadius centred on the
                        ' point. Top is Y plus the half-radius, so Y grows upward here.
                        Rect.Top = PointInLayerUnit.Y + (dNewSearchRadius / 2)
                        Rect.Left = PointInLayerUnit.X - (dNewSearchRadius / 2)
                        Rect.Right = PointInLayerUnit.X + (dNewSearchRadius / 2)
                        Rect.Bottom = PointInLayerUnit.Y - (dNewSearchRadius / 2)
                        rs = layer.SearchShape(Rect, SearchMethod.IntersectSearch)

                    Case AspMap.LayerType.RegionLayer
                        rs = layer.SearchShape(PointInLayerUnit, SearchMethod.IntersectSearch)

                    Case Else
                        ' An unsupported layer type ends the whole scan, so layers after it are
                        ' never searched.
                        Exit For
                End Select
            End If

            ' rs can still hold an EOF result from an earlier layer. Only a non-EOF result counts
            ' as a hit.
            If Not rs Is Nothing Then
                If Not rs.EOF Then
                    recordset = rs
                    IdentifyFeature = nLC
                    Exit For
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Writes a header row of field names, then one row per record. The recordset is rewound first
    ''' and is left at EOF afterwards.
    ''' </summary>
    Public Sub PrintRecordset(ByRef Page As Object, Recset As Object, bgColor As Object)

        Dim j
        Page.Response.Write("<TABLE CELLPADDING=1 CELLSPACING=1 border=0>")

        'This line will print the fields as the first row of the table
        For j = 0 To Recset.FieldCount - 1
            Page.Response.Write("<TH BGCOLOR=""" & bgColor & """><b>" & Recset.FieldName(j) & "</b>")
        Next
        ' if the record-set is not at EOF, then move it back to first row
        If Not Recset.EOF Then Recset.MoveFirst()

        ' Loop until the end of the recset
        Do While Not Recset.EOF
            'To access the values contained in each cell of a row
            Page.Response.Write("<TR>")

            For j = 0 To Recset.FieldCount - 1
                Page.Response.Write("<TD" & " BGCOLOR=""" & bgColor & """" & ">" & Recset(j) & "</TD>")
            Next

            Page.Response.Write("</TR>")

            Recset.MoveNext()
        Loop

        Page.Response.Write("</TABLE>")
    End Sub

    ''' <summary>
    ''' Writes a separate two-column table of name and value for each record.
    ''' </summary>
    Public Sub PrintRecordset2(ByRef Page As Object, Recset As Object, bgColor As Object)

        ' if the record-set is not at EOF, then move it back to first row
        If Not Recset.EOF Then Recset.MoveFirst()

        ' Loop until the end of the recset
        Do While Not Recset.EOF
            'To access the values contained in each cell of a row
            Page.Response.Write("<TABLE CELLPADDING=1 CELLSPACING=1 border=0>")


            For i As Integer = 0 To Recset.FieldCount - 1
                Page.Response.Write("<TR>")
                Page.Response.Write("<TD" & " BGCOLOR=""" & bgColor & """" & "><b>" & Recset.FieldName(i) & "</b> </TD>")
                Page.Response.Write("<TD" & " BGCOLOR=""" & bgColor & """" & ">" & Recset(i) & "</TD>")
                Page.Response.Write("</TR>")
            Next

            Page.Response.Write("</TABLE>")


            Recset.MoveNext()
        Loop

    End Sub

    ' Remove old temp image files
    Public Sub RemoveTempImageFiles(ByRef Page As System.Web.UI.Page, ByVal strTempVDir As String)
        Dim objTools As Tools = New Tools
        Dim strError As String = objTools.RemoveTempFiles(Page.Server.MapPath(strTempVDir), 5)

        ' Any non-empty error text from the clean-up is raised as an exception.
        If Len(strError) > 0 Then Throw New Exception("ERROR:" & strError & " Make sure that the " & Page.Server.MapPath(strTempVDir) & " directory " & "has Read/Write/Modify permissions for the IUSR_YourMachineName and ASPNET IIS user accounts (IIS and ASP.NET).")

    End Sub

    'This function returns the virtual directory path to the image file that was saved
    'It throws an exception if the image file can't be saved
    Public Function SaveImageToTempFile(ByRef Page, ByVal imgObj, ByVal strTempVDir)

        Dim strDir As String
        Dim strFilename As String
        Dim strImagePath As String

        'Retrieve a unique string, which will be used as a unique file name to avoid website 
        ' users stepping onto each other's map image. This is important in case multiple users
        'will be requesting their own map image generation at the same time.

        ' get unique string-member function of Tools object
        strFilename = tempImagePrefix & (New Tools).GetUniqueString()

        ' The format is forced to GIF so that it matches the ".gif" extension added below.
        imgObj.ImageFormat = AspMap.ImageFormat.GifFormat

        strFilename = strFilename & ".gif"

        strDir = Page.Server.MapPath(strTempVDir)

        'Construct the complete image file path which will be returned by this function
        strImagePath = strDir & "\" & strFilename

        ' The image is saved with the disk path, but the caller gets the virtual path joined with
        ' "/".
        If Not imgObj.SaveImage(strImagePath) Then
            Throw New Exception("ERROR: Can't save the temporary image file: " & strImagePath & ". Make sure " & "that the " & strDir & " directory has Read/Write/Modify permissions for the IUSR_yourmachinename and ASPNET IIS user accounts (IIS and ASP.NET).")
        Else
            ' return path of temporary image file
            SaveImageToTempFile = strTempVDir & "/" & strFilename
        End If

    End Function

    Public Sub AddMapLayer(ByVal Map, ByVal strLayerPath)
        If Not Map.AddLayer(strLayerPath) Then
            Throw New Exception("Attempt to add a layer has failed: " & strLayerPath)
        End If
    End Sub

    Public Function GetColorFromScheme(ByVal strSchemeName, ByVal nColor)

        Dim pastel() As Integer = {RGB(165, 211, 148), RGB(231, 166, 165), RGB(206, 166, 206), RGB(255, 166, 165), RGB(173, 174, 214), RGB(206, 219, 156), RGB(147, 199, 222), RGB(239, 227, 90), RGB(239, 239, 239), RGB(198, 170, 123), RGB(231, 227, 123), RGB(181, 227, 255), RGB(239, 223, 255), RGB(231, 255, 239), RGB(255, 247, 132), RGB(206, 255, 132), RGB(140, 255, 151), RGB(214, 211, 214), RGB(222, 199, 173), RGB(173, 174, 214)}
        Dim summer() As Integer = {RGB(198, 101, 74), RGB(255, 115, 0), RGB(189, 182, 107), RGB(247, 182, 99), RGB(206, 195, 148), RGB(206, 154, 24), RGB(247, 231, 140), RGB(165, 147, 90), RGB(173, 150, 0), RGB(255, 251, 198), RGB(107, 138, 107), RGB(255, 235, 198), RGB(107, 138, 107), RGB(255, 199, 173), RGB(107, 138, 107), RGB(115, 130, 33), RGB(165, 182, 82), RGB(206, 195, 148)}
        Dim color
        Dim nIndex

        Select Case LCase(strSchemeName)
            Case "summer"
                color = summer
            Case "pastel"
                color = pastel
            Case Else
                ' An unknown scheme name gives white instead of an error.
                GetColorFromScheme = RGB(255, 255, 255)
                Exit Function
        End Select

        If (nColor > UBound(color)) Then
            ' Large indexes wrap by the array length. Example: pastel has 20 colours, so nColor 25
            ' gives 25 - 20*1 = 5.
            nIndex = nColor - ((UBound(color) + 1) * Int(nColor / (UBound(color) + 1)))
        Else
            nIndex = nColor
        End If

        GetColorFromScheme = color(nIndex)

    End Function

    Public Sub DrawScaleBar(ByVal Map, ByVal ScaleBarLengthInPixels, ByVal ScaleBarUnit)
        Dim sbStr
        Dim sbX
        Dim sbY
        Dim sbLength
        Dim sbWidth
        Dim sbDistance
        Dim font
        Dim symbol

        sbDistance = Map.ConvertDistance(Map.ToMapDistance(ScaleBarLengthInPixels), Map.MapUnit, ScaleBarUnit)

        ' Every unit other than Miles is labelled as km or m.
        If ScaleBarUnit = AspMap.MeasureUnit.Miles Then
            If sbDistance >= 1 Then
                sbStr = System.Math.Round(sbDistance, 1) & " mi"
            Else
                ' Distances under 1 switch to the smaller unit. Example: 0.25 mi becomes "1320
                ' ft".
                sbStr = System.Math.Round(sbDistance * 5280, 0) & " ft"
            End If
        Else
            If sbDistance >= 1 Then
                sbStr = System.Math.Round(sbDistance, 1) & " km"
            Else
                sbStr = System.Math.Round(sbDistance * 1000, 0) & " m"
            End If
        End If

        font = New AspMap.Font

        font.Size = 12

        symbol = New AspMap.Symbol

        symbol.FillColor = RGB(255, 255, 255)
        symbol.Size = 1

        ' The bar height is the text height plus 2 pixels, so the label fits inside the bar.
        sbWidth = font.GetStringHeight(sbStr) + 2
        sbLength = font.GetStringWidth(sbStr)

        ' The drawing calls below take pixel coordinates.
        Map.DrawingUnits = AspMap.DrawingUnits.PixelUnits

        'Fill the scale bar rectangle
        sbX = Map.Width - ScaleBarLengthInPixels - 2
        sbY = Map.Height - sbWidth - 2
        Map.DrawRectangle(sbX, sbY, sbX + ScaleBarLengthInPixels, sbY + sbWidth, symbol)

        ' The label is centred horizontally within the bar.
        Map.DrawString(sbX + (ScaleBarLengthInPixels - sbLength) / 2, sbY + 1, sbStr, font)

        ' Drawing units are always reset to MapUnits, whatever they were before the call.
        Map.DrawingUnits = AspMap.DrawingUnits.MapUnits

    End Sub

    ''' <summary>
    ''' Both values are ordinary arguments, so both are evaluated before the condition is tested.
    ''' </summary>
    Public Function iif(ByVal cond As Boolean, ByVal trueValue As Object, ByVal falseValue As Object)
        If (cond) Then
            iif = trueValue
        Else
            iif = falseValue
        End If
    End Function

    Public Function GetDirString(ByVal dir As AspMap.CompassDirection)
        Select Case (dir)
            Case AspMap.CompassDirection.North
                GetDirString = "North"
            Case AspMap.CompassDirection.NorthEast
                GetDirString = "Northeast"
            Case AspMap.CompassDirection.East
                GetDirString = "East"
            Case AspMap.CompassDirection.SouthEast
                GetDirString = "Southeast"
            Case AspMap.CompassDirection.South
                GetDirString = "South"
            Case AspMap.CompassDirection.SouthWest
                GetDirString = "Southwest"
            Case AspMap.CompassDirection.West
                GetDirString = "West"
            Case AspMap.CompassDirection.NorthWest
                ' Any other direction value returns Nothing.
                GetDirString = "Northwest"
        End Select
    End Function

End Module
