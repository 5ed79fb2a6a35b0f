' Creates Revit element types and placed elements: family-based beam, column and DLJC types; wall,
' floor, roof, slab-edge, filled-region and text-note types; and grid dimensions, columns, beams
' and text notes. Most type builders follow one path. GetFamily finds the family in doc or loads
' it from an .rfa under SysPath\NewRFA\<version>, and an empty family gets a first type through
' the family editor. Existing types are then keyed by name in a VB Collection, and the requested
' type is either reused by name or made by ElementTypeDuplicate, which appends the first free
' number; new types have any RevitDBOClass property entity cleared. Most methods change doc
' without opening a transaction, so the caller holds one, while CopyElementType and parts of the
' two proxy-family builders open their own. Every Line is built through CreateLine, which refuses
' points closer together than Precision2.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.ApplicationServices
Imports System.IO
Imports RevitGeometryLib

''' <summary>
''' Holds only shared members, so nothing is instantiated; the one piece of shared state is
''' Precision2.
''' </summary>
Public Class CreateDetailElement
    ''' <summary>
    ''' Minimum distance, in document units, below which CreateLine returns Nothing and NewGridDim
    ''' gives up. It is a shared writable field, so changing it changes both for every caller.
    ''' </summary>
    Public Shared Precision2 As Double = 0.00263

    ''' <summary>
    ''' Builds a linear dimension between two parallel grids near their chosen ends in
    ''' doc.ActiveView and returns its id. It returns Nothing when a grid is not straight, the grids
    ''' are not parallel, the dimension line would be too short or NewDimension throws. StartOrEnd1
    ''' and StartOrEnd2 are endpoint indexes, 0 or 1, passed to GetEndPoint, and offsetLen is how
    ''' far from that end, along the grid, the dimension line sits.
    ''' </summary>
    Public Shared Function NewGridDim(ByVal doc As Document, ByVal grid1 As Grid, ByVal grid2 As Grid, ByVal StartOrEnd1 As Integer, ByVal StartOrEnd2 As Integer, Optional offsetLen As Double = 5.0) As ElementId
        Dim dimLine As Line = Nothing
        Dim refArray As New ReferenceArray
        Dim [dim] As Dimension
        Dim gridLine1 = TryCast(grid1.Curve, Line)
        Dim gridLine2 = TryCast(grid2.Curve, Line)
        If gridLine1 Is Nothing OrElse gridLine2 Is Nothing Then
            Return Nothing
        End If
        ' AngleTo gives 0 for grids running the same way and π for opposite ones; any other angle,
        ' outside double_equals tolerance, means the grids are not parallel and no dimension is
        ' attempted.
        Dim angle = gridLine1.Direction.AngleTo(gridLine2.Direction)
        If Not GeometryGraphy.double_equals(angle, 0) AndAlso Not GeometryGraphy.double_equals(angle, Math.PI) Then
            Return Nothing
        End If
        Dim dir1 = gridLine1.Direction
        ' Line.Direction runs from endpoint 0 to endpoint 1, so negating it for endpoint 1 makes
        ' dir1 point from the chosen end back along the grid toward its other end; dir2 is handled
        ' the same way.
        If StartOrEnd1 = 1 Then
            dir1 = -dir1
        End If
        Dim dir2 = gridLine2.Direction
        If StartOrEnd2 = 1 Then
            dir2 = -dir2
        End If
        Dim offsetLen1 = offsetLen
        Dim offsetLen2 = offsetLen
        ' Vector from grid1's chosen end to grid2's chosen end; its projection onto dir1 measures
        ' how far the two ends are staggered along the grids.
        Dim betweenDir = grid2.Curve.GetEndPoint(StartOrEnd2) - grid1.Curve.GetEndPoint(StartOrEnd1)
        Dim angle1 = dir1.AngleTo(betweenDir)
        ' The grid whose end lies behind gets the stagger added to its offset, so both dimension
        ' points land on one line across the grids. Example: grid1 end (0,0), grid2 end (10,3),
        ' both dirs (0,1), offsetLen 5. The distance is about 10.44 and cos(angle1) is 3/10.44, so
        ' offsetLen1 = 5 + 3 = 8, giving pt01 (0,8) and pt02 (10,8). An obtuse angle lengthens
        ' offsetLen2 instead, and an exact right angle leaves both offsets as given.
        If angle1 < Math.PI / 2 Then
            offsetLen1 += Math.Cos(angle1) * grid2.Curve.GetEndPoint(StartOrEnd2).DistanceTo(grid1.Curve.GetEndPoint(StartOrEnd1))
        ElseIf angle1 > Math.PI / 2 Then
            offsetLen2 += Math.Abs(Math.Cos(angle1)) * grid2.Curve.GetEndPoint(StartOrEnd2).DistanceTo(grid1.Curve.GetEndPoint(StartOrEnd1))
        End If
        Dim pt01 = grid1.Curve.GetEndPoint(StartOrEnd1) + dir1 * offsetLen1
        Dim pt02 = grid2.Curve.GetEndPoint(StartOrEnd2) + dir2 * offsetLen2
        ' Points this close leave nothing to measure; CreateLine applies the same Precision2 test
        ' again just below.
        If pt01.DistanceTo(pt02) < Precision2 Then
            Return Nothing
        End If
        dimLine = CreateLine(grid1.Curve.GetEndPoint(StartOrEnd1) + dir1 * offsetLen1, grid2.Curve.GetEndPoint(StartOrEnd2) + dir2 * offsetLen2)
        If dimLine Is Nothing Then
            Return Nothing
        End If
        Dim selector As AnalyticalModelSelector = New AnalyticalModelSelector(grid1.Curve)
        selector.CurveSelector = AnalyticalCurveSelector.WholeCurve
        ' The references are built from the Grid elements themselves, so the dimension measures
        ' between the two grid lines.
        refArray.Append(New Reference(grid1))
        selector = New AnalyticalModelSelector(grid2.Curve)
        selector.CurveSelector = AnalyticalCurveSelector.StartPoint
        refArray.Append(New Reference(grid2))
        ' Any exception from NewDimension becomes a Nothing result instead of reaching the caller.
        Try
            [dim] = doc.Create.NewDimension(doc.ActiveView, dimLine, refArray)
        Catch ex As Exception
            Return Nothing
        End Try

        refArray.Clear()

        Return [dim].Id
    End Function

    ''' <summary>
    ''' Returns the symbol of family familyName whose name matches TypeName ignoring case, or else
    ''' duplicates the first symbol under TypeName. When the family has no symbols, it is deleted
    ''' and fetched again through GetFamily, which then no longer finds it in doc and reloads it
    ''' from its .rfa file.
    ''' </summary>
    Public Shared Function NewFamilySymbol(ByVal doc As Document, ByVal familyName As String, ByVal TypeName As String) As FamilySymbol
        Dim family = GetFamily(doc, familyName)
        Dim syms = RevitVersionClass.GetFamilySymbols(family)
        If syms.Count = 0 Then
            doc.Delete(family.Id)
            family = GetFamily(doc, familyName)
            syms = RevitVersionClass.GetFamilySymbols(family)
        End If
        For Each symbol As FamilySymbol In syms
            ' ToLower on both sides makes the match case-insensitive, so a request for "KL1"
            ' returns an existing "kl1".
            If symbol.Name.ToLower = TypeName.ToLower Then
                Return symbol
            End If
        Next
        ' With no match, the first symbol is duplicated under TypeName exactly as the caller cased
        ' it.
        Return syms(0).Duplicate(TypeName)
    End Function

    ''' <summary>
    ''' Gets or creates a rectangular type in family "框架柱" named after its section in millimetres,
    ''' then attaches the 构造柱 entity from RevitDBOClass. B and H are in feet: 304.8 converts them to
    ''' millimetres, and 0.0001 is added before CInt rounds. Example: B = 0.7874 ft gives 239.9995 +
    ''' 0.0001, which rounds to 240, and H = 1.6404 ft gives 500, so the name is "框240*500mm".
    ''' </summary>
    Public Shared Function NewGzzType(ByVal doc As Document, ByVal B As Double, ByVal H As Double) As FamilySymbol
        Dim w = CInt(B * 304.8 + 0.0001)
        Dim hMm = CInt(H * 304.8 + 0.0001)
        Dim TypeName = "框" & w & "*" & hMm & "mm"
        ' With bAddSuffix False, an existing type of this exact name comes back unchanged, with b
        ' and h untouched, and still has the entity attached on the next line.
        Dim gzzType = NewColumnType_JX(doc, "框架柱", TypeName, B, H, False)
        RevitDBOClass.AddProperty(gzzType, RevitDBOClass.GetEntity(EntityClassNameEnum.构造柱.ToString, doc, Nothing, ""))
        Return gzzType
    End Function

    ''' <summary>
    ''' Gets or creates a rectangular beam type in family familyName. The name is TypeName followed
    ''' by "矩形截面{b}*{h}mm", with b and h rounded to whole millimetres; with bAddSuffix, the first
    ''' free number is inserted between the two parts. New types get "b" and "h" set to the rounded
    ''' sizes converted back to feet.
    ''' </summary>
    Public Shared Function NewBeamType(doc As Document, ByVal familyName As String, ByVal TypeName As String, B As Double, H As Double, Optional bAddSuffix As Boolean = False) As FamilySymbol
        Dim family = GetFamily(doc, familyName)
        Dim syms = RevitVersionClass.GetFamilySymbols(family)
        ' An empty family has nothing to duplicate from, so a first type is made in the family
        ' editor. EditFamily opens a family document, a transaction there adds the type (with a
        ' trailing "_" when bAddSuffix), and LoadFamily pushes the family back into doc with
        ' MeFamilyLoadOptions. The symbols are then read again.
        If syms.Count = 0 Then
            Dim doc1 = doc.EditFamily(family)
            If Not doc1 Is Nothing Then
                Dim fmng = doc1.FamilyManager
                Dim StrTypeName = TypeName
                If bAddSuffix Then
                    StrTypeName &= "_"
                End If
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()
                Dim NewType = fmng.NewType(StrTypeName)
                tran1.Commit()
                Dim m_FamilyLoadOptionsNew = New MeFamilyLoadOptions
                family = doc1.LoadFamily(doc, m_FamilyLoadOptionsNew)
                syms = RevitVersionClass.GetFamilySymbols(family)
            End If

            ' Closing without saving discards the family document; the family already loaded into
            ' doc stays.
            doc1.Close(False)
        End If
        ' Symbols are keyed by name in a VB Collection, whose keys compare without regard to case.
        ' Its Item(1) is the first symbol added, which serves as the duplication template below.
        Dim typeColl As New Collection
        For Each fsym As FamilySymbol In syms
            If Not typeColl.Contains(fsym.Name) Then
                If Not typeColl.Contains(fsym.Name) Then
                    typeColl.Add(fsym, fsym.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim beamSym As FamilySymbol = Nothing
        Dim bw = CInt(B * 304.8 + 0.0001)
        Dim BH = CInt(H * 304.8 + 0.0001)
        ' Example: B = 0.98425 ft and H = 1.9685 ft give bw 300 and BH 600, so bhStr is
        ' "矩形截面300*600mm" and, without the suffix, fullName is TypeName followed by it.
        Dim bhStr = "矩形截面" & bw & "*" & BH & "mm"
        Dim fullName = TypeName & bhStr
        If bAddSuffix Then
            ' With the suffix, ElementTypeDuplicate tries TypeName & 1 & bhStr, then 2 and so on,
            ' and duplicates the first symbol under the first name not taken; the result comes
            ' back through beamSym.
            ElementTypeDuplicate(typeColl, Nothing, beamSym, TypeName, 1, bhStr)
        Else
            ' A matching name is returned at once, so its b, h and entity are left exactly as they
            ' are.
            If typeColl.Contains(fullName) Then
                beamSym = typeColl.Item(fullName)
                Return beamSym
            Else
                Dim s1 As FamilySymbol = typeColl.Item(1)
                beamSym = s1.Duplicate(fullName)
            End If
        End If
        If beamSym Is Nothing Then
            Return Nothing
        End If
        ' Sizes are written from the rounded millimetre values, so the stored dimensions agree
        ' with the type name; for example, 0.98425 ft is stored as 300/304.8 ft.
        RevitVersionClass.GetElemParameter(beamSym, "b").Set(bw / 304.8)
        RevitVersionClass.GetElemParameter(beamSym, "h").Set(BH / 304.8)
        ' If RevitDBOClass finds a property entity on the new type, it is cleared, so the type
        ' starts without that data.
        notype_ent = RevitDBOClass.GetPropertyEntity(beamSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(beamSym)
        End If
        Return beamSym
    End Function

    ''' <summary>
    ''' Gets or creates a round column type in familyName. R is a radius, and the type's "b"
    ''' parameter receives the diameter R * 2, so R = 0.5 ft writes 1.0. A null typeName, or one
    ''' that is blank after trimming, gives Nothing. Matching, numbering and the empty-family branch
    ''' follow NewBeamType, with no size part in the name.
    ''' </summary>
    Public Shared Function NewColumnType_R(ByVal doc As Document, ByVal familyName As String, ByVal typeName As String, R As Double, Optional bAddSuffix As Boolean = False) As FamilySymbol
        If typeName Is Nothing Then
            Return Nothing
        End If
        ' Trimming means " Z1 " is looked up and created as "Z1".
        typeName = Trim(typeName)
        If typeName.Length = 0 Then
            Return Nothing
        End If
        Dim family = GetFamily(doc, familyName)
        Dim syms = RevitVersionClass.GetFamilySymbols(family)

        If syms.Count = 0 Then
            Dim doc1 = doc.EditFamily(family)
            If Not doc1 Is Nothing Then
                Dim fmng = doc1.FamilyManager
                Dim StrTypeName = typeName
                If bAddSuffix Then
                    StrTypeName &= "_"
                End If
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()
                Dim NewType = fmng.NewType(StrTypeName)
                tran1.Commit()
                Dim m_FamilyLoadOptionsNew = New MeFamilyLoadOptions
                family = doc1.LoadFamily(doc, m_FamilyLoadOptionsNew)
                syms = RevitVersionClass.GetFamilySymbols(family)
            End If
            doc1.Close(False)
        End If
        Dim typeColl As New Collection
        For Each fsym As FamilySymbol In syms
            If Not typeColl.Contains(fsym.Name) Then
                If Not typeColl.Contains(fsym.Name) Then
                    typeColl.Add(fsym, fsym.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim ColumnSym As FamilySymbol = Nothing
        If bAddSuffix Then
            ElementTypeDuplicate(typeColl, Nothing, ColumnSym, typeName, 1, "")
        Else
            If typeColl.Contains(typeName) Then
                ColumnSym = typeColl.Item(typeName)

                Return ColumnSym
            Else
                Dim s1 As FamilySymbol = typeColl.Item(1)
                ColumnSym = s1.Duplicate(typeName)
            End If
        End If
        If ColumnSym Is Nothing Then
            Return Nothing
        End If
        ' A family without a "b" parameter still returns the new type, just with its size unset.
        Dim pR = RevitVersionClass.GetElemParameter(ColumnSym, "b")
        If pR IsNot Nothing Then
            pR.Set(R * 2)
        End If

        notype_ent = RevitDBOClass.GetPropertyEntity(ColumnSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(ColumnSym)
        End If
        Return ColumnSym
    End Function

    ''' <summary>
    ''' Gets or creates a rectangular column type. Unlike the beam and round-column builders, it has
    ''' no empty-family branch, so familyName must already hold at least one symbol for duplication
    ''' to work. B and H are written to "b" and "h" exactly as given in feet, without rounding.
    ''' </summary>
    Public Shared Function NewColumnType_JX(ByVal doc As Document, ByVal familyName As String, ByVal typeName As String, B As Double, H As Double, Optional bAddSuffix As Boolean = False) As FamilySymbol
        If typeName Is Nothing Then
            Return Nothing
        End If
        typeName = Trim(typeName)
        If typeName.Length = 0 Then
            Return Nothing
        End If
        Dim family = GetFamily(doc, familyName)
        Dim syms = RevitVersionClass.GetFamilySymbols(family)
        Dim typeColl As New Collection
        For Each sym As FamilySymbol In syms
            If Not typeColl.Contains(sym.Name) Then
                If Not typeColl.Contains(sym.Name) Then
                    typeColl.Add(sym, sym.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim ColumnSym As FamilySymbol = Nothing
        If bAddSuffix Then
            ElementTypeDuplicate(typeColl, Nothing, ColumnSym, typeName, 1, "")
        Else
            ' Existing names return early, so B and H are applied only to newly duplicated types.
            If typeColl.Contains(typeName) Then
                ColumnSym = typeColl.Item(typeName)

                Return ColumnSym
            Else
                Dim s1 As FamilySymbol = typeColl.Item(1)
                ColumnSym = s1.Duplicate(typeName)
            End If
        End If
        If ColumnSym Is Nothing Then
            Return Nothing
        End If
        Dim pB = RevitVersionClass.GetElemParameter(ColumnSym, "b")
        If pB IsNot Nothing Then
            pB.Set(B)
        End If

        Dim pH = RevitVersionClass.GetElemParameter(ColumnSym, "h")
        If pH IsNot Nothing Then
            pH.Set(H)
        End If

        notype_ent = RevitDBOClass.GetPropertyEntity(ColumnSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(ColumnSym)
        End If
        Return ColumnSym
    End Function

    ''' <summary>
    ''' Builds or reuses a one-type family named "楼板超高-" plus the adjusted typeName, whose solid is
    ''' an extrusion of curveArray, and returns its first symbol. Any failure returns Nothing. The
    ''' family starts from template ProxyFamily.rfa under SysPath\NewRFA\&lt;version&gt;; the solid
    ''' rises from the template's first level to its second, and its top face is aligned to the
    ''' second level.
    ''' </summary>
    Public Shared Function NewColumnType_YX(ByVal doc As Document, ByVal app As Application, ByVal curveArray As CurveArray, ByVal typeName As String, Optional bInStart As Boolean = False) As FamilySymbol
        Dim bTransaction As Boolean = False
        ' Under version 2014, the method forces the file route and opens its own transaction on
        ' doc for the load; bTransaction records that the method, not the caller, owns that
        ' transaction.
        If Not bInStart Then
            If CInt(doc.Application.VersionNumber) = 2014 Then
                bInStart = True
                bTransaction = True
            End If
        End If
        ' The listed characters and words become "_" before the name is used in family and file
        ' names; for example, "300*500-坡度" becomes "300_500__". Only uppercase "X" is replaced.
        typeName = typeName.Replace("*", "_").Replace("X", "_").Replace("-", "_").Replace("坡度", "_").Replace("角度", "_").Replace("=", "_").Replace("~", "_")

        Try
            Dim familyName As String = "楼板超高"
            Dim proxyFamily As Family = Nothing
            Dim families = New FilteredElementCollector(doc).OfClass(GetType(Family)).ToElements()
            ' A family already loaded under the full name is reused without rebuilding, whatever
            ' its geometry, so one typeName maps to one shape per document.
            For Each element In families
                If element.Name.Equals(familyName & "-" & typeName) Then
                    proxyFamily = element
                    Exit For
                End If
            Next
            If proxyFamily Is Nothing Then
                Dim doc1 As Document
                Try
                    ' A template that cannot be opened produces an error dialog naming the
                    ' expected path, and the method returns Nothing.
                    doc1 = app.NewFamilyDocument(SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\ProxyFamily.rfa")
                Catch ex As Exception
                    TaskDialog.Show("错误", SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\ProxyFamily.rfa" & "文件不存在")
                    Return Nothing
                End Try
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()

                '设置族单元名称空间
                doc1.OwnerFamily.Parameter(BuiltInParameter.FAMILY_NAME_PREFIX).Set(2)

                ' The template needs at least two levels: the first is the sketch base, and the
                ' second fixes the height. For example, levels at elevations 0 and 3 give an
                ' extrusion 3 ft tall.
                Dim lvls = New FilteredElementCollector(doc1).OfClass(GetType(Level)).ToElements()
                Dim lvl_pro As Level = lvls(0)
                Dim lvl_DingBan As Level = lvls(1)
                Dim sp = SketchPlane.Create(doc1, RevitVersionClass.GetLevelPlaneReference(lvl_pro))
                Dim ca As New CurveArrArray
                ca.Append(curveArray)
                Dim height = lvl_DingBan.Elevation - lvl_pro.Elevation
                Dim ext = doc1.FamilyCreate.NewExtrusion(True, ca, sp, height)
                ' The family gets a single type named typeName, which becomes the symbol returned
                ' at the end.
                Dim f1 = doc1.FamilyManager.NewType(typeName)

                ' Without a top face, or without a section view to align in, the family
                ' transaction is rolled back, the document closed and Nothing returned.
                Dim faces = GeometryGraphy.GetTopFaceFromInstance(doc1, app, ext)
                If faces Is Nothing OrElse faces.Count = 0 Then
                    tran1.RollBack()
                    doc1.Close(False)
                    Return Nothing
                End If
                Dim face = faces(0)
                Dim sections = New FilteredElementCollector(doc1).OfClass(GetType(ViewSection)).ToElements()
                If sections Is Nothing OrElse sections.Count = 0 Then
                    tran1.RollBack()
                    doc1.Close(False)
                    Return Nothing
                End If
                Dim view As ViewSection = sections(0)
                ' Aligning the top face with the upper level's plane ties the solid's top to that
                ' level.
                doc1.FamilyCreate.NewAlignment(view, RevitVersionClass.GetLevelPlaneReference(lvl_DingBan), face.Reference)

                tran1.Commit()
                ' File route: the family is saved as "楼板超高-<typeName>.rfa", overwriting any
                ' earlier file, then loaded into doc by path so it takes that file name as its
                ' family name. The file is deleted afterwards.
                If bInStart Then
                    Dim tr As Transaction = Nothing
                    If bTransaction Then
                        tr = New Transaction(doc, "新建族单元")
                        tr.Start()
                    End If
                    Dim proxyFamilypath As String = SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\" & familyName & "-" & typeName & ".rfa"
                    Dim saveOpt = New SaveAsOptions()
                    saveOpt.OverwriteExistingFile = True
                    doc1.SaveAs(proxyFamilypath, saveOpt)
                    doc1.Close(False)
                    doc.LoadFamily(proxyFamilypath, proxyFamily)
                    IO.File.Delete(proxyFamilypath)
                    If bTransaction Then
                        tr.Commit()
                    End If
                Else
                    ' Direct route: LoadFamily pushes the family document into doc, and a new
                    ' transaction renames it. Because this Transaction starts on doc, doc must not
                    ' already be in a transaction at this point.
                    Dim opt2 = New MeFamilyLoadOptions
                    proxyFamily = doc1.LoadFamily(doc, opt2)
                    Dim tran2 As New Transaction(doc, "新建族单元")
                    tran2.Start()
                    proxyFamily.Name = familyName & "-" & typeName
                    tran2.Commit()
                    doc1.Close(False)
                End If
            End If
            ' An existing family that has no symbols gives Nothing instead of a type.
            Dim fsyms = RevitVersionClass.GetFamilySymbols(proxyFamily)
            If fsyms.Count = 0 Then
                Return Nothing
            Else
                Return fsyms(0)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Places an instance of DLJCType at origin on level as a structural column, sets its
    ''' FAMILY_LEVEL_PARAM to level, and rotates it by angle about a vertical axis through origin. A
    ''' missing level or type gives Nothing.
    ''' </summary>
    Public Shared Function NewDLJC(ByVal doc As Document, ByVal DLJCType As FamilySymbol, ByVal origin As XYZ, ByVal angle As Double, ByVal level As Level) As ElementId
        If level Is Nothing Then
            Return Nothing
        End If
        If DLJCType Is Nothing Then
            Return Nothing
        End If
        Dim creater = doc.Create

        ' A symbol has to be active before instances of it can be placed, so an inactive type is
        ' activated first.
        If Not DLJCType.IsActive Then
            DLJCType.Activate()
        End If
        Dim d = creater.NewFamilyInstance(origin, DLJCType, level, StructuralType.Column)
        If d Is Nothing Then
            Return Nothing
        End If
        Dim elev = d.Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM)
        Dim elev2 = d.Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM)

        If elev IsNot Nothing Then
            elev.Set(level.Id)
        End If
        ' Only an exact 0.0 skips rotation. The axis runs from z 0 to z 10 at origin's X and Y,
        ' and RotateElement takes the angle in radians.
        If Not angle.Equals(0.0) Then
            Dim p = New XYZ(origin.X, origin.Y, 0)
            Dim p1 = New XYZ(origin.X, origin.Y, 10)
            Dim line = CreateLine(p, p1)
            ElementTransformUtils.RotateElement(doc, d.Id, line, angle)
        End If
        Return d.Id
    End Function

    '新建叠落基础类型(JX截面)
    Public Shared Function NewDLJCType_JX(ByVal doc As Document, ByVal familyName As String, ByVal typeName As String, B As Double, H As Double, Optional bAddSuffix As Boolean = False) As FamilySymbol
        ' Gets or creates a rectangular type in familyName, writing B to "基础宽" and H to "埋深高" on
        ' new types only. The empty-family branch and suffix numbering follow NewBeamType, with no
        ' size part in the name.
        Dim family = GetFamily(doc, familyName)
        Dim syms = RevitVersionClass.GetFamilySymbols(family)
        If syms.Count = 0 Then
            Dim doc1 = doc.EditFamily(family)
            If Not doc1 Is Nothing Then
                Dim fmng = doc1.FamilyManager
                Dim StrTypeName = typeName
                If bAddSuffix Then
                    StrTypeName &= "_"
                End If
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()
                Dim NewType = fmng.NewType(StrTypeName)
                tran1.Commit()
                Dim m_FamilyLoadOptionsNew = New MeFamilyLoadOptions
                family = doc1.LoadFamily(doc, m_FamilyLoadOptionsNew)
                syms = RevitVersionClass.GetFamilySymbols(family)
            End If
            doc1.Close(False)
        End If
        Dim typeColl As New Collection
        For Each sym As FamilySymbol In syms
            If Not typeColl.Contains(sym.Name) Then
                typeColl.Add(sym, sym.Name)
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim DLJCSym As FamilySymbol = Nothing
        If bAddSuffix Then
            ElementTypeDuplicate(typeColl, Nothing, DLJCSym, typeName, 1, "")
        Else
            If typeColl.Contains(typeName) Then
                DLJCSym = typeColl.Item(typeName)

                Return DLJCSym
            Else
                Dim s1 As FamilySymbol = typeColl.Item(1)
                DLJCSym = s1.Duplicate(typeName)
            End If
        End If
        If DLJCSym Is Nothing Then
            Return Nothing
        End If
        Dim pB = RevitVersionClass.GetElemParameter(DLJCSym, "基础宽")
        If pB IsNot Nothing Then
            pB.Set(B)
        End If
        Dim pH = RevitVersionClass.GetElemParameter(DLJCSym, "埋深高")
        If pH IsNot Nothing Then
            pH.Set(H)
        End If

        notype_ent = RevitDBOClass.GetPropertyEntity(DLJCSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(DLJCSym)
        End If
        Return DLJCSym
    End Function

    '新建叠落基础类型(异形截面)
    Public Shared Function NewDLJCType_YX(ByVal doc As Document, ByVal app As Application, ByVal curveArray As CurveArray, ByVal typeName As String, Optional bInStart As Boolean = False) As FamilySymbol
        ' Builds or reuses family "叠落基础-" plus typeName from template ProxyFamily2.rfa. The
        ' profile, passed through CurveArrVerticalToZ with 0, is extruded 450 mm on the template's
        ' first level, and the top face is dimensioned from that level with the dimension labelled
        ' by a new parameter "yhD". The 2014 switch, the two load routes and Nothing on failure
        ' behave as in NewColumnType_YX, but typeName is used without character replacement.
        Dim bTransaction As Boolean = False
        If Not bInStart Then
            If doc.Application.VersionNumber = "2014" Then
                bInStart = True
                bTransaction = True
            End If
        End If
        Try
            Dim crtArray = GeometryOperation.CurveArrVerticalToZ(curveArray, 0)
            Dim familyName As String = "叠落基础"
            Dim proxyFamily As Family = Nothing
            Dim families = New FilteredElementCollector(doc).OfClass(GetType(Family)).ToElements()
            For Each element In families
                If element.Name.Equals(familyName & "-" & typeName) Then
                    proxyFamily = element
                    Exit For
                End If
            Next
            If proxyFamily Is Nothing Then
                Dim doc1 As Document
                Try
                    doc1 = app.NewFamilyDocument(SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\ProxyFamily2.rfa")
                Catch ex As Exception
                    TaskDialog.Show("错误", SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\ProxyFamily2.rfa" & "文件不存在")
                    Return Nothing
                End Try
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()

                '设置族单元名称空间
                doc1.OwnerFamily.Parameter(BuiltInParameter.FAMILY_NAME_PREFIX).Set(2)

                Dim lvls = New FilteredElementCollector(doc1).OfClass(GetType(Level)).ToElements()
                Dim lvl_pro As Level = lvls(0)
                Dim sp = SketchPlane.Create(doc1, RevitVersionClass.GetLevelPlaneReference(lvl_pro))
                Dim ca As New CurveArrArray
                ca.Append(crtArray)
                ' 450 / 304.8 is 450 mm in the document's foot units, about 1.476 ft.
                Dim height = 450 / 304.8
                Dim ext = doc1.FamilyCreate.NewExtrusion(True, ca, sp, height)
                Dim f1 = doc1.FamilyManager.NewType(typeName)
                Dim para1 = RevitVersionClass.AddParameter("yhD", doc1)
                Dim faces = GeometryGraphy.GetTopFaceFromInstance(doc1, app, ext)
                If faces Is Nothing OrElse faces.Count = 0 Then
                    tran1.RollBack()
                    doc1.Close(False)
                    Return Nothing
                End If
                Dim face = faces(0)
                Dim sections = New FilteredElementCollector(doc1).OfClass(GetType(ViewSection)).ToElements()
                If sections Is Nothing OrElse sections.Count = 0 Then
                    tran1.RollBack()
                    doc1.Close(False)
                    Return Nothing
                End If
                Dim view As ViewSection = sections(0)

                ' The dimension line is a vertical segment at x = 10 covering the same 450 mm,
                ' crossing the level plane and the top face it references.
                Dim line1 = CreateLine(New XYZ(10, 0, 0), New XYZ(10, 0, 450 / 304.8))
                Dim refArray = New ReferenceArray()
                refArray.Append(RevitVersionClass.GetLevelPlaneReference(lvl_pro))
                refArray.Append(face.Reference)
                Dim [dim] = doc1.FamilyCreate.NewDimension(view, line1, refArray)
                ' Labelling the dimension with "yhD" lets that parameter drive the distance from
                ' the level to the top face; the extrusion end is changed only after the label is
                ' in place.
                [dim].FamilyLabel = para1
                ext.Parameter(BuiltInParameter.EXTRUSION_END_PARAM).Set(-450 / 304.8)

                tran1.Commit()
                If bInStart Then
                    Dim tr As Transaction = Nothing
                    If bTransaction Then
                        tr = New Transaction(doc, "新建族单元")
                        tr.Start()
                    End If
                    Dim proxyFamilypath As String = SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\" & familyName & "-" & typeName & ".rfa"
                    Dim saveOpt = New SaveAsOptions()
                    saveOpt.OverwriteExistingFile = True
                    doc1.SaveAs(proxyFamilypath, saveOpt)
                    doc1.Close(False)
                    doc.LoadFamily(proxyFamilypath, proxyFamily)
                    IO.File.Delete(proxyFamilypath)
                    If bTransaction Then
                        tr.Commit()
                    End If
                Else
                    Dim opt2 = New MeFamilyLoadOptions
                    proxyFamily = doc1.LoadFamily(doc, opt2)
                    Dim tran2 As New Transaction(doc, "新建族单元")
                    tran2.Start()
                    proxyFamily.Name = familyName & "-" & typeName
                    tran2.Commit()
                    doc1.Close(False)
                End If
            End If
            Dim fsyms = RevitVersionClass.GetFamilySymbols(proxyFamily)
            If fsyms.Count = 0 Then
                Return Nothing
            Else
                Return fsyms(0)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '装饰墙类型
    Public Shared Function NewDecorateWallType(ByVal doc As Document, ByVal TypeName As String, Optional bAddSuffix As Boolean = True) As WallType
        ' 40 mm expressed in feet; the result is an ordinary NewWallType with one layer of that
        ' width and, by default, a numbered name.
        Dim w1 = 40.0 / 304.8
        Return NewWallType(doc, TypeName, w1, bAddSuffix)
    End Function

    '卫生器具类型
    Public Shared Function NewWMQJType(ByVal doc As Document) As WallType
        ' Creates a numbered wall type, "卫生间1", "卫生间2" and so on, from the first wall type whose
        ' family name is "系统墙", with one structural layer 0.01312 thick. It has no Try, so if no
        ' type is produced, the GetCompoundStructure call below throws to the caller.
        Dim wallType As WallType = Nothing
        Dim wallSym As WallType = Nothing
        Dim fullName = "卫生间"
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(WallType))
        For Each e In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "系统墙" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        ElementTypeDuplicate(typeColl, Nothing, wallSym, fullName, 1, "")
        ' Replacing the layer list with a single structural layer, with StructuralMaterialIndex
        ' pointing at it, leaves the new type as one uniform layer whatever the template held.
        Dim compoundS = wallSym.GetCompoundStructure
        Dim laySets = New List(Of CompoundStructureLayer)
        Dim layS As CompoundStructureLayer = Nothing
        layS = New CompoundStructureLayer
        layS.Width = 0.01312
        layS.Function = MaterialFunctionAssignment.Structure
        laySets.Add(layS)
        compoundS.SetLayers(laySets)
        compoundS.StructuralMaterialIndex = 0
        wallSym.SetCompoundStructure(compoundS)
        Dim notype_ent = RevitDBOClass.GetPropertyEntity(wallSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(wallSym)
        End If
        Return wallSym
    End Function

    ''' <summary>
    ''' Gets or creates a floor type among those whose family name is "楼板", then gives it one
    ''' structural layer of thickness width, in feet. With bAddSuffix (default True), the name is
    ''' TypeName plus the first free number; without it, an existing TypeName is returned unchanged.
    ''' An empty template set makes Item(1) throw inside the Try, so that case, like any other API
    ''' failure, gives Nothing.
    ''' </summary>
    Public Shared Function NewFloorType(ByVal doc As Document, ByVal width As Double, ByVal TypeName As String, Optional bAddSuffix As Boolean = True) As FloorType
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(FloorType))
        For Each e As FloorType In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "楼板" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim Sym As FloorType = Nothing
        Try
            If bAddSuffix Then
                ElementTypeDuplicate(typeColl, Nothing, Sym, TypeName, 1, "")
            Else
                If typeColl.Contains(TypeName) Then
                    Sym = typeColl.Item(TypeName)

                    Return Sym
                Else
                    Dim s1 As FloorType = typeColl.Item(1)
                    Sym = s1.Duplicate(TypeName)
                End If
            End If
            Dim compoundS = Sym.GetCompoundStructure
            Dim laySets = New List(Of CompoundStructureLayer)
            Dim layS As CompoundStructureLayer = Nothing
            layS = New CompoundStructureLayer
            layS.Width = width
            layS.Function = MaterialFunctionAssignment.Structure
            laySets.Add(layS)
            compoundS.SetLayers(laySets)
            compoundS.StructuralMaterialIndex = 0
            Sym.SetCompoundStructure(compoundS)
        Catch ex As Exception
            Return Nothing
        End Try

        notype_ent = RevitDBOClass.GetPropertyEntity(Sym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(Sym)
        End If
        Return Sym
    End Function

    ''' <summary>
    ''' Gets or creates a filled region type among those of family "填充区域" and styles new ones. A
    ''' FillPatternElement named "实体填充" is created with the fixed values shown and set as the
    ''' pattern; the background flag is set to True, the colour to red (255, 0, 0) and the line
    ''' weight to 8. Failures inside the Try give Nothing.
    ''' </summary>
    Public Shared Function NewFilledRegion(ByVal doc As Document, ByVal TypeName As String, Optional bAddSuffix As Boolean = True) As FilledRegionType
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(FilledRegionType))
        For Each e As FilledRegionType In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "填充区域" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim Sym As FilledRegionType = Nothing
        Try
            If bAddSuffix Then
                ElementTypeDuplicate(typeColl, Nothing, Sym, TypeName, 1, "")
            Else
                If typeColl.Contains(TypeName) Then
                    Sym = typeColl.Item(TypeName)

                    Return Sym
                Else
                    Dim s1 As FilledRegionType = typeColl.Item(1)
                    Sym = s1.Duplicate(TypeName)
                End If
            End If
            ' No existing pattern is looked up, so each call that reaches this point adds another
            ' FillPatternElement to doc.
            Dim fillp = New FillPattern("实体填充", FillPatternTarget.Model, FillPatternHostOrientation.ToView, 0.785398163397448, 32.808399, 32.808399)
            Dim fillpe = FillPatternElement.Create(doc, fillp)
            RevitVersionClass.FilledRegionTypeBackground(Sym, True)
            RevitVersionClass.FilledRegionTypeFillPatternId(Sym, fillpe.Id)
            Dim col1 = New Color(255, 0, 0)
            RevitVersionClass.FilledRegionTypeColor(Sym, col1)

            Sym.LineWeight = 8
        Catch ex As Exception
            Return Nothing
        End Try

        notype_ent = RevitDBOClass.GetPropertyEntity(Sym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(Sym)
        End If
        Return Sym
    End Function

    ''' <summary>
    ''' Creates a numbered type, "混合结构-构件样式1", "…2" and so on, in family "装饰结构框柱", first giving the
    ''' family a type through the family editor if it has none. The family's first symbol is the
    ''' duplication template.
    ''' </summary>
    Public Shared Function NewDecorateJsjType(ByVal doc As Document) As FamilySymbol
        Dim family = GetFamily(doc, "装饰结构框柱")
        Dim syms = RevitVersionClass.GetFamilySymbols(family)
        If syms.Count = 0 Then
            Dim doc1 = doc.EditFamily(family)
            If Not doc1 Is Nothing Then
                Dim fmng = doc1.FamilyManager
                Dim tran1 As New Transaction(doc1, "新建族单元")
                tran1.Start()
                Dim NewType = fmng.NewType("混合结构-构件样式")
                tran1.Commit()

                Dim m_FamilyLoadOptionsNew = New MeFamilyLoadOptions
                family = doc1.LoadFamily(doc, m_FamilyLoadOptionsNew)
                syms = RevitVersionClass.GetFamilySymbols(family)
            End If

            doc1.Close(False)
        End If
        ' When the family was empty, the type just made carries the bare name "混合结构-构件样式", so
        ' numbering still starts at 1 and that first type is never returned.
        Dim typeColl As New Collection
        For Each fsym As FamilySymbol In syms
            If Not typeColl.Contains(fsym.Name) Then
                typeColl.Add(fsym, fsym.Name)
            End If
        Next
        Dim jsjSym As FamilySymbol = Nothing
        Dim newName = "混合结构-构件样式"
        ElementTypeDuplicate(typeColl, Nothing, jsjSym, newName, 1, "")

        Dim notype_ent = RevitDBOClass.GetPropertyEntity(jsjSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(jsjSym)
        End If

        Return jsjSym
    End Function

    ''' <summary>
    ''' Creates a numbered roof type, "C01-标准1", "C01-标准2" and so on, from the first roof type of
    ''' family "常规", with one structural layer 0.00656 thick. Like NewWMQJType, it has no Try.
    ''' </summary>
    Public Shared Function NewRoofType(ByVal doc As Document) As RoofType
        Dim rfTypr As RoofType = Nothing
        Dim RfTypeSym As RoofType = Nothing
        Dim fullName = "C01-标准"

        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(RoofType))
        For Each e In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "常规" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        ElementTypeDuplicate(typeColl, Nothing, RfTypeSym, fullName, 1, "")
        Dim compoundS = RfTypeSym.GetCompoundStructure
        Dim laySets = New List(Of CompoundStructureLayer)
        Dim layS As CompoundStructureLayer = Nothing
        layS = New CompoundStructureLayer
        layS.Width = 0.00656
        layS.Function = MaterialFunctionAssignment.Structure
        laySets.Add(layS)
        compoundS.SetLayers(laySets)
        compoundS.StructuralMaterialIndex = 0
        RfTypeSym.SetCompoundStructure(compoundS)

        Dim notype_ent = RevitDBOClass.GetPropertyEntity(RfTypeSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(RfTypeSym)
        End If
        Return RfTypeSym
    End Function

    ''' <summary>
    ''' Gets or creates a wall type among the "系统墙" types, giving new ones a single structural layer
    ''' of thickness width. Naming and failure handling follow NewFloorType, so with bAddSuffix
    ''' False an existing type keeps its layers.
    ''' </summary>
    Public Shared Function NewWallType(ByVal doc As Document, ByVal TypeName As String, ByVal width As Double, Optional bAddSuffix As Boolean = True) As WallType
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(WallType))
        For Each e As WallType In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "系统墙" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim wallSym As WallType = Nothing
        Try
            If bAddSuffix Then
                ElementTypeDuplicate(typeColl, Nothing, wallSym, TypeName, 1, "")
            Else
                If typeColl.Contains(TypeName) Then
                    wallSym = typeColl.Item(TypeName)

                    Return wallSym
                Else
                    Dim s1 As WallType = typeColl.Item(1)
                    wallSym = s1.Duplicate(TypeName)
                End If
            End If
            Dim compoundS = wallSym.GetCompoundStructure
            Dim laySets = New List(Of CompoundStructureLayer)
            Dim layS As CompoundStructureLayer = Nothing
            layS = New CompoundStructureLayer
            layS.Width = width
            layS.Function = MaterialFunctionAssignment.Structure
            laySets.Add(layS)
            compoundS.SetLayers(laySets)
            compoundS.StructuralMaterialIndex = 0
            wallSym.SetCompoundStructure(compoundS)
        Catch ex As Exception
            Return Nothing
        End Try

        notype_ent = RevitDBOClass.GetPropertyEntity(wallSym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(wallSym)
        End If
        Return wallSym
    End Function

    ''' <summary>
    ''' Same steps as NewFloorType, but templates come only from floor types of family "基础底板", so
    ''' foundation slab types are duplicated from each other and not from ordinary floors.
    ''' </summary>
    Public Shared Function NewFoundationSlabType(ByVal doc As Document, ByVal TypeName As String, ByVal width As Double, Optional bAddSuffix As Boolean = True) As FloorType
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(FloorType))
        For Each e As FloorType In fc.ToElements
            If e.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "基础底板" Then
                If Not typeColl.Contains(e.Name) Then
                    typeColl.Add(e, e.Name)
                End If
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim Sym As FloorType = Nothing
        Try
            If bAddSuffix Then
                ElementTypeDuplicate(typeColl, Nothing, Sym, TypeName, 1, "")
            Else
                If typeColl.Contains(TypeName) Then
                    Sym = typeColl.Item(TypeName)

                    Return Sym
                Else
                    Dim s1 As FloorType = typeColl.Item(1)
                    Sym = s1.Duplicate(TypeName)
                End If
            End If
            Dim compoundS = Sym.GetCompoundStructure
            Dim laySets = New List(Of CompoundStructureLayer)
            Dim layS As CompoundStructureLayer = Nothing
            layS = New CompoundStructureLayer
            layS.Width = width
            layS.Function = MaterialFunctionAssignment.Structure
            laySets.Add(layS)
            compoundS.SetLayers(laySets)
            compoundS.StructuralMaterialIndex = 0
            Sym.SetCompoundStructure(compoundS)
        Catch ex As Exception
            Return Nothing
        End Try

        notype_ent = RevitDBOClass.GetPropertyEntity(Sym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(Sym)
        End If
        Return Sym
    End Function

    ''' <summary>
    ''' Slab edge type that uses a profile named TypeName. If no profile has that name, the first
    ''' profile of the matching family is duplicated under it, and without any such profile the
    ''' result is Nothing.
    ''' </summary>
    Public Shared Function NewSlabEdgeType(ByVal doc As Document, ByVal duplicateType As SlabEdgeType, ByVal TypeName As String, ByVal width As Double) As SlabEdgeType
        ' During the profile search, tpMTSym keeps the first "板边缘轮廓" profile seen as a fallback,
        ' and mwSym the one whose name equals TypeName, compared case-sensitively with
        ' String.Equals.
        Dim seType As SlabEdgeType = Nothing
        Dim mwSym As FamilySymbol = Nothing
        Dim tpMTSym As FamilySymbol = Nothing
        Dim Fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(FamilySymbol)).OfCategory(BuiltInCategory.OST_ProfileFamilies) ' 创建FilteredElementCollector收集器
        Dim seTypeIdColl As ICollection(Of ElementId) = Fc.ToElementIds()

        Dim notype_ent As Entity
        For Each seid In seTypeIdColl
            Dim profileSym As FamilySymbol = TryCast(doc.GetElement(seid), FamilySymbol)

            If profileSym Is Nothing Then
                Continue For
            Else
                If profileSym.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "板边缘轮廓" Then
                    If tpMTSym Is Nothing Then
                        tpMTSym = profileSym
                    End If
                    If (TypeName.Equals(profileSym.Name)) Then
                        mwSym = profileSym
                        Exit For
                    End If
                End If
            End If
        Next
        If mwSym Is Nothing Then
            If tpMTSym Is Nothing Then Return Nothing
            mwSym = tpMTSym.Duplicate(TypeName)
        End If

        ' With no duplicateType given, every SlabEdgeType is scanned. The last "板边缘" type seen
        ' becomes the template, and a type already named TypeName, in any family, is returned at
        ' once without changing its profile or entity.
        If duplicateType Is Nothing Then
            Dim fc1 As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(SlabEdgeType))
            Dim ele1 = fc1.ToElementIds()
            For Each seid In ele1
                Dim edgeType As SlabEdgeType = TryCast(doc.GetElement(seid), SlabEdgeType)
                If edgeType Is Nothing Then
                    Continue For
                Else
                    If edgeType.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME).AsString = "板边缘" Then
                        duplicateType = edgeType
                    End If
                    If (TypeName.Equals(edgeType.Name)) Then
                        seType = edgeType
                        Return seType
                    End If
                End If
            Next
        End If
        Try
            ' A supplied duplicateType skips that name check, so a TypeName already in use makes
            ' Duplicate throw and the method return Nothing.
            If Not duplicateType Is Nothing Then
                seType = TryCast(duplicateType.Duplicate(TypeName), SlabEdgeType)
                ' The new edge type's "轮廓族" parameter is pointed at the chosen profile's id, tying
                ' the edge to the profile named TypeName.
                Dim pedg = RevitVersionClass.GetElemParameter(seType, "轮廓族")
                If pedg IsNot Nothing Then
                    pedg.Set(mwSym.Id)
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        notype_ent = RevitDBOClass.GetPropertyEntity(seType)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(seType)
        End If
        Return seType
    End Function

    ''' <summary>
    ''' Duplicates duplicateType under typeName plus the first free number, inside its own
    ''' transaction, so the caller must not hold one on doc. It then attaches the source's
    ''' RevitDBOClass property entity to the copy. Example: typeName "A" with "A1" already taken
    ''' gives "A2".
    ''' </summary>
    Public Shared Function CopyElementType(ByVal doc As Document, ByVal duplicateType As ElementType, ByVal typeName As String) As ElementType
        If duplicateType Is Nothing Then
            Return Nothing
        End If
        Dim typeColl = New Collection()
        Dim fc As New FilteredElementCollector(doc)
        ' Filtering by the runtime class alone collects every element of that class in any
        ' category, so names from other categories also count as taken.
        fc = fc.OfClass(duplicateType.GetType)
        Dim eles = fc.ToElements
        For Each e As Element In eles
            If Not typeColl.Contains(e.Name) Then
                typeColl.Add(e, e.Name)
            End If
        Next

        Dim newType As ElementType = Nothing
        Dim tr = New Transaction(doc, "新建族单元")
        tr.Start()
        ElementTypeDuplicate(typeColl, duplicateType, newType, typeName, 1, "")
        If Not newType Is Nothing Then
            RevitDBOClass.AddProperty(newType, RevitDBOClass.GetPropertyEntity(duplicateType))
        End If

        tr.Commit()

        Return newType

    End Function

    ''' <summary>
    ''' Chooses the name for a new type and duplicates it. The candidate is name &amp; num &amp;
    ''' dimension when num is non-zero, otherwise just name. If typeColl already has that key, the
    ''' sub calls itself with num + 1. Only the call that finds a free name duplicates, from
    ''' duplicateType or else from typeColl's first item, and writes the result to newType.
    ''' </summary>
    Public Shared Sub ElementTypeDuplicate(ByVal typeColl As Collection, ByVal duplicateType As ElementType, ByRef newType As ElementType, ByVal name As String, Optional num As Integer = 0, Optional dimension As String = "")
        Dim fullName = name
        ' A non-zero Integer converts to True here. Example: name "A", num 0, with "A" and "A1"
        ' present: "A" is taken, so the sub tries "A1", which is also taken, and settles on "A2".
        If num Then
            fullName = name & num & dimension
        End If
        ' Item(1) is read before any check, so typeColl must hold at least one element even when
        ' duplicateType is supplied.
        Dim s1 As ElementType = typeColl.Item(1)
        Dim createNew As Boolean = True
        ' Collection keys compare ignoring case, so "a1" in typeColl also blocks "A1". Each taken
        ' number adds one level of recursion.
        If typeColl.Contains(fullName) Then
            createNew = False
            num += 1
            ElementTypeDuplicate(typeColl, duplicateType, newType, name, num, dimension)
        End If

        If createNew Then
            If duplicateType Is Nothing Then
                duplicateType = s1
            End If
            ' A failed Duplicate shows an error dialog and leaves newType unchanged.
            Try
                newType = duplicateType.Duplicate(fullName)
            Catch ex As Exception
                TaskDialog.Show("错误", "类型新建失败！")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Duplicates type under newName unless an element of the same class and category already has
    ''' that name. With bShowTask, a Yes/No dialog decides: No returns the existing element, while
    ''' Yes deletes it and goes on, so type is then duplicated. Without bShowTask, the existing
    ''' element is returned silently. Deleting changes doc, so the caller must hold a transaction.
    ''' </summary>
    Public Shared Function ElementTypeDuplicate(ByVal doc As Document, ByVal type As ElementType, ByVal newName As String, Optional bShowTask As Boolean = True) As ElementType
        Dim dr As TaskDialogResult = TaskDialogResult.No

        Dim eleList = New FilteredElementCollector(doc).OfClass(type.GetType).OfCategoryId(type.Category.Id).ToElements
        For Each ele1 In eleList
            If newName = ele1.Name Then
                If bShowTask Then
                    dr = TaskDialog.Show("错误", "名称在同类型中已存在！是否替换？", TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No)
                    If dr = TaskDialogResult.No Then
                        Return ele1
                    ElseIf dr = TaskDialogResult.Yes Then

                        doc.Delete(ele1.Id)
                    End If
                Else
                    Return ele1
                End If
            End If
        Next
        Return type.Duplicate(newName)

    End Function
    ''' <summary>
    ''' Turns the X and Y basis vectors about Z by angle with MeMatrix.MatrixRotationOnZ and hands
    ''' them, as the note's right and up directions, to RevitVersionClass.NewTextNote along with
    ''' length, alignment and text.
    ''' </summary>
    Public Shared Function NewTextNote(ByVal doc As Document, ByVal view As View, ByVal textT As TextNoteType, ByVal origin As XYZ, ByVal angle As Double, ByVal length As Double, ByVal textAlign As TextAlignFlags, ByVal strText As String) As TextNote
        Dim rightDirection As XYZ = XYZ.BasisX
        Dim upDirection As XYZ = XYZ.BasisY
        rightDirection = MeMatrix.MatrixRotationOnZ(rightDirection, angle)
        upDirection = MeMatrix.MatrixRotationOnZ(upDirection, angle)
        Return RevitVersionClass.NewTextNote(doc, view, textT, origin, rightDirection, upDirection, length, textAlign, strText)
    End Function

    ''' <summary>
    ''' Returns the family named familyName already in doc, or else loads it from
    ''' SysPath\NewRFA\&lt;version number&gt;\&lt;familyName&gt;.rfa. A missing file shows a dialog
    ''' with the file name and returns Nothing. Loading changes doc, so the caller must hold a
    ''' transaction.
    ''' </summary>
    Public Shared Function GetFamily(ByVal doc As Document, ByVal familyName As String) As Family
        Dim _family As Family = Nothing

        Dim fc As New FilteredElementCollector(doc)
        fc.OfClass(GetType(Family))

        Dim fList = fc.ToElements
        If fList IsNot Nothing Then
            ' Count is used as a Boolean here, so a document with no families skips the loop.
            If fList.Count Then
                For Each e In fList
                    Dim f1 As Family = CType(e, Family)
                    If f1.Name = familyName Then
                        _family = f1
                        Exit For
                    End If
                Next
            End If
        End If
        If _family Is Nothing Then
            Dim filepath As String = SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\" & familyName & ".rfa"
            ' Dir finds no normal file at a missing path, which sends the method to the error
            ' dialog instead of LoadFamily.
            If Dir(filepath, vbNormal) = "" Then
                TaskDialog.Show("错误", "名称为：" & familyName & ".rfa")
                Return Nothing
            Else
                doc.LoadFamily(filepath, _family)
            End If
        End If
        Return _family
    End Function

    ''' <summary>
    ''' Same lookup as the two-argument GetFamily, except that the file is sought in subfolder
    ''' FileName of the version folder; an empty FileName falls back to the version folder itself.
    ''' </summary>
    Public Shared Function GetFamily(ByVal doc As Document, ByVal FileName As String, ByVal familyName As String) As Family
        Dim _family As Family = Nothing

        Dim fc As New FilteredElementCollector(doc)
        Dim fList = fc.OfClass(GetType(Family)).ToElements
        If fList IsNot Nothing Then
            If fList.Count Then
                For Each e In fList
                    Dim f1 As Family = CType(e, Family)
                    If f1.Name = familyName Then
                        _family = f1
                        Exit For
                    End If
                Next
            End If
        End If
        If _family Is Nothing Then
            Dim filepath As String = ""
            If FileName = "" Then
                filepath = SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\" & familyName & ".rfa"
            Else
                filepath = SysPath & "\NewRFA\" & doc.Application.VersionNumber & "\" & FileName & "\" & familyName & ".rfa"
            End If

            If Dir(filepath, vbNormal) = "" Then
                TaskDialog.Show("错误", "名称为：" & familyName & ".rfa")
                Return Nothing
            Else
                doc.LoadFamily(filepath, _family)
            End If
        End If
        Return _family
    End Function

    ''' <summary>
    ''' Duplicates the first element of fySymbols under typeName plus the first free number,
    ''' checking names only within fySymbols, and clears any property entity on the result. An empty
    ''' list makes ElementTypeDuplicate throw at Item(1).
    ''' </summary>
    Public Shared Function NewBjType(ByVal doc As Document, ByVal typeName As String, ByVal fySymbols As List(Of Element)) As FamilySymbol
        Dim typeColl As New Collection
        For Each ele In fySymbols
            If Not typeColl.Contains(ele.Name) Then
                typeColl.Add(ele, ele.Name)
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim Sym As FamilySymbol = Nothing
        ElementTypeDuplicate(typeColl, Nothing, Sym, typeName, 1, "")
        notype_ent = RevitDBOClass.GetPropertyEntity(Sym)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(Sym)
        End If
        Return Sym
    End Function

    ''' <summary>
    ''' Line.CreateBound rejects segments shorter than Revit's short-curve tolerance, so points
    ''' closer than Precision2 return Nothing instead of reaching it.
    ''' </summary>
    Public Shared Function CreateLine(ByVal pt0 As XYZ, ByVal pt1 As XYZ) As Line
        If pt0.DistanceTo(pt1) < Precision2 Then
            Return Nothing
        End If
        Return Line.CreateBound(pt0, pt1)
    End Function

    ''' <summary>
    ''' Builds an arc from pt0 to pt1 through a third point, found by pushing the chord midpoint out
    ''' to Radius from center; type 1 keeps that point on the midpoint's side and -1 puts it
    ''' opposite, choosing between the two arcs. Example: center (0,0,0), Radius 1, pt0 (1,0,0), pt1
    ''' (0,1,0): the midpoint (0.5,0.5,0) becomes (0.707,0.707,0) for the short arc, or
    ''' (-0.707,-0.707,0) with type -1 for the long one. Exceptions from Arc.Create give Nothing.
    ''' </summary>
    Public Shared Function CreateArc(ByVal center As XYZ, ByVal Radius As Double, ByVal pt0 As XYZ, ByVal pt1 As XYZ, Optional type As Integer = 1) As Arc
        Dim pt2 = (pt0 + pt1) / 2
        Dim tDir = (pt2 - center).Normalize * type
        pt2 = center + tDir * Radius
        Try
            Return Arc.Create(pt0, pt1, pt2)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Places a structural column of columnType at origin, from level1 plus offset1 up to level2
    ''' plus offset2, and rotates it about a vertical axis through origin. With bInspectIntersect,
    ''' it deletes the column again if the intersection check finds anything. It returns the new id,
    ''' or Nothing when level1 or columnType is missing, placement fails or an intersection is
    ''' found.
    ''' </summary>
    Public Shared Function NewColumn(doc As Document, columnType As FamilySymbol, origin As XYZ, angle As Double,
                                     level1 As Level, level2 As Level, Optional offset1 As Double = 0, Optional offset2 As Double = 0, Optional bInspectIntersect As Boolean = False) As ElementId
        If level1 Is Nothing Then
            Return Nothing
        End If
        If columnType Is Nothing Then
            Return Nothing
        End If
        Dim creater = doc.Create
        Dim d As FamilyInstance = Nothing

        If Not columnType Is Nothing Then
            If Not columnType.IsActive Then
                columnType.Activate()
            End If
            d = creater.NewFamilyInstance(origin, columnType, level1, StructuralType.Column)
        End If
        If d Is Nothing Then
            Return Nothing
        End If
        Dim h As Double = 0
        ' Without level2, the column is topped on level1 and its height is just offset2 - offset1;
        ' with level2, it is the difference between the two absolute elevations.
        If level2 Is Nothing Then
            h = offset2 - offset1
            level2 = level1
        Else
            h = level2.Elevation + offset2 - (level1.Elevation + offset1)
        End If

        ' A height under 0.0001 ft, including any negative height, is replaced by a fixed
        ' 9.842519685 ft above the base: offset2 is solved so that level2.Elevation + offset2 =
        ' level1.Elevation + offset1 + 9.842519685. Example: no level2, level1 at 0, both offsets
        ' 0 gives h = 0 and offset2 = 9.842519685.
        If h < 0.0001 Then
            offset2 = 9.842519685 + level1.Elevation + offset1 - level2.Elevation
        End If

        Dim elev = d.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
        Dim opL1 = d.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)
        Dim op1 = d.Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)
        Dim op2 = d.Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)
        ' Each level and offset parameter is written only if the instance exposes it, so families
        ' without top constraints still place.
        If elev IsNot Nothing Then
            elev.Set(level1.Id)
        End If
        If Not op1 Is Nothing Then
            op1.Set(offset1)
        End If
        If Not opL1 Is Nothing Then
            opL1.Set(level2.Id)
        End If
        If Not op2 Is Nothing Then
            op2.Set(offset2)
        End If
        If Not angle.Equals(0.0) Then
            Dim p = New XYZ(origin.X, origin.Y, 0)
            Dim p1 = New XYZ(origin.X, origin.Y, 10)
            Dim line = CreateLine(p, p1)
            ElementTransformUtils.RotateElement(doc, d.Id, line, angle)
        End If
        If bInspectIntersect Then
            Dim ents As IList(Of Element) = Nothing
            ' The list filled by RevitClass.GetElementByInteserct for structural-column
            ' FamilyInstances against d decides the outcome: any entry deletes the new column and
            ' returns Nothing.
            RevitClass.GetElementByInteserct(doc, GetType(FamilyInstance), BuiltInCategory.OST_StructuralColumns, d, ents)
            If ents.Count > 0 Then
                doc.Delete(d.Id)
                Return Nothing
            End If
        End If
        Return d.Id
    End Function

    ''' <summary>
    ''' Places a structural beam of beamType along dCurve at Level and sets its reference level to
    ''' Level when they differ. It then fixes the justification: YZ and Z justification 0, Y
    ''' justification 2, and Y and Z offsets 0. It returns the id, or Nothing when beamType is
    ''' missing or no instance was created.
    ''' </summary>
    Public Shared Function NewBeam(ByVal doc As Document, ByVal beamType As FamilySymbol, ByVal dCurve As Curve, ByVal Level As Level) As ElementId
        If beamType Is Nothing Then
            Return Nothing
        End If
        Dim familyinstance As FamilyInstance = Nothing
        Dim st = StructuralType.Beam
        If Not beamType.IsActive Then
            beamType.Activate()
        End If
        familyinstance = doc.Create.NewFamilyInstance(dCurve, beamType, Level, st)
        If Not familyinstance Is Nothing Then
            Dim pRefLevel = familyinstance.Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
            If pRefLevel IsNot Nothing Then
                If Not Level Is Nothing Then
                    If (pRefLevel.AsElementId <> Level.Id) Then
                        pRefLevel.Set(Level.Id)
                    End If
                End If
            End If
            ' These five parameters are set without null checks, so every beam family placed here
            ' must expose them.
            Dim pYZJustification = familyinstance.Parameter(BuiltInParameter.YZ_JUSTIFICATION)
            pYZJustification.Set(0)
            Dim pYJustification = familyinstance.Parameter(BuiltInParameter.Y_JUSTIFICATION)
            pYJustification.Set(2)
            Dim pYOffset = familyinstance.Parameter(BuiltInParameter.Y_OFFSET_VALUE)
            pYOffset.Set(0)
            Dim pZJustification = familyinstance.Parameter(BuiltInParameter.Z_JUSTIFICATION)
            pZJustification.Set(0)
            Dim pZOffset = familyinstance.Parameter(BuiltInParameter.Z_OFFSET_VALUE)
            pZOffset.Set(0)
            Return familyinstance.Id
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets or creates a text note type, numbered from typeName by default, and formats new types:
    ''' TEXT_SIZE from size, font "宋体", width factor 1, italic flag isItalic, and SKETCH_LINE_STYLE
    ''' 0.0. With bAddSuffix False, an existing type of that name is returned without any
    ''' formatting.
    ''' </summary>
    Public Shared Function NewTextNoteType(ByVal doc As Document, ByVal typeName As String, Optional ByVal textColor As Integer = -1, Optional ByVal isItalic As Integer = 0, Optional ByVal bAddSuffix As Boolean = True, Optional ByVal size As Double = 0.004938) As TextNoteType
        Dim typeColl As New Collection
        Dim fc As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(TextNoteType))
        Dim eles = fc.ToElements()
        For Each ele As TextNoteType In eles
            If Not typeColl.Contains(ele.Name) Then
                typeColl.Add(ele, ele.Name)
            End If
        Next
        Dim notype_ent As Entity = Nothing
        Dim noType As TextNoteType = Nothing
        If bAddSuffix Then
            ElementTypeDuplicate(typeColl, Nothing, noType, typeName, 1, "")
        Else
            If typeColl.Contains(typeName) Then
                noType = typeColl.Item(typeName)
                Return noType
            Else
                Dim s1 As TextNoteType = typeColl.Item(1)
                noType = s1.Duplicate(typeName)
            End If
        End If
        If Not noType Is Nothing Then
            noType.Parameter(BuiltInParameter.TEXT_SIZE).Set(size)
            noType.Parameter(BuiltInParameter.TEXT_FONT).Set("宋体")
            noType.Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).Set(1)
            ' -1 keeps the template's colour; any other value is written as the integer
            ' LINE_COLOR.
            If textColor <> -1 Then
                noType.Parameter(BuiltInParameter.LINE_COLOR).Set(textColor)
            End If
            noType.Parameter(BuiltInParameter.TEXT_STYLE_ITALIC).Set(isItalic)
            noType.Parameter(BuiltInParameter.SKETCH_LINE_STYLE).Set(0.0)
        End If
        notype_ent = RevitDBOClass.GetPropertyEntity(noType)
        If Not notype_ent Is Nothing Then
            RevitDBOClass.ClearProperty(noType)
        End If
        Return noType
    End Function

End Class
