' Models a rectangular flagstone tile by its top-left corner, width and height, with every read
' rounded and a wet-set mode that trims a fixed allowance from the right and bottom edges. Each
' tile belongs to a TileLayout and can be copied or cloned; a clone keeps a link to the first tile
' of its clone chain. Scale12 divides all sizes and coordinates by 12, once only. GetVertices
' returns the corners as AutoCAD points, and GetRelativePositionTo compares the rounded edges of
' two tiles to say whether they touch along a side and which edges line up. LicenseManager, in the
' same file, activates two helper libraries, builds the product license with a 30-day trial
' counted from installation, and prints a banner when a document is open.
Namespace BribeVo
Public Class FlagStone
    ''' <summary>
    ''' Subtracted from width and height whenever TypeSet is 1. BotX and BotY apply it too, so the
    ''' trimmed rectangle keeps its top-left corner and shrinks from the right and bottom.
    ''' </summary>
    Public Const wetsetContract As Double = 0.5
    Public Const minStaggerDist As Double = 6.0#
    ''' <summary>
    ''' Width and Height round to 4 decimals, and corner coordinates to 3 (Precision - 1). The edge
    ''' equality tests in GetRelativePositionTo therefore compare rounded values.
    ''' </summary>
    Private Const Precision As Integer = 4
    ''' <summary>
    ''' Of these, only ColorCode is carried over by Clone, and DrawTile reads it to choose the
    ''' drawing colour.
    ''' </summary>
    Friend Ordinal As Integer, ColorCode As Integer, Group As Integer, Priority As Integer
    Private _layout As AngleGeometry.TileLayout
    Private _objectId As Autodesk.AutoCAD.DatabaseServices.ObjectId
    Private _typeSet As Integer
    Private _height As Double
    Private _width As Double
    Private _topX As Double
    Private _topY As Double
    ''' <summary>
    ''' Guards Scale12 so that a second call does not divide the values by 12 again.
    ''' </summary>
    Private _scaled As Boolean
    ''' <summary>
    ''' Built once in the constructor from the width and height as given, so it keeps the unscaled
    ''' numbers after Scale12.
    ''' </summary>
    Private _size As String
    ''' <summary>
    ''' Points at the root of a clone chain. Clone sets it so that a clone of a clone refers to the
    ''' same original, not to its immediate parent.
    ''' </summary>
    Friend _origin As FlagStone
    Friend ReadOnly Property GetLayout As AngleGeometry.TileLayout
        Get
            Return _layout
        End Get
    End Property
    Public Property ObjectID As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Get
            Return _objectId
        End Get
        Set(value As Autodesk.AutoCAD.DatabaseServices.ObjectId)
            _objectId = value
        End Set
    End Property
    Public Property TypeSet As Integer
        Get
            Return _typeSet
        End Get
        Set(value As Integer)
            _typeSet = value
        End Set
    End Property
    Public ReadOnly Property Height() As Double
        Get
            ' Rounds on every read while the stored value stays exact, e.g. a stored 3.14159265
            ' reads as 3.1416.
            Height = System.Math.Round(_height, Precision)
        End Get
    End Property
    Public ReadOnly Property Width() As Double
        Get
            Width = System.Math.Round(_width, Precision)
        End Get
    End Property
    Public Property TopX As Double
        Get
            ' Rounds to 3 decimals on read but stores whatever is assigned. A compound update such
            ' as TopX += d therefore starts from the rounded value, and each update drops digits
            ' past the third decimal.
            Return System.Math.Round(_topX, Precision - 1)
        End Get
        Set(ByVal value As Double)
            _topX = value
        End Set
    End Property
    Public Property TopY As Double
        Get
            Return System.Math.Round(_topY, Precision - 1)
        End Get
        Set(ByVal value As Double)
            _topY = value
        End Set
    End Property
    ''' <summary>
    ''' With TypeSet 1 a height of 12 gives 11.5. Any other TypeSet returns Height unchanged.
    ''' </summary>
    Public Function RealHeight() As Double
        If TypeSet = 1 Then
            RealHeight = Height - wetsetContract
        Else
            RealHeight = Height
        End If
    End Function
    Public Function RealWidth() As Double
        If TypeSet = 1 Then
            RealWidth = Width - wetsetContract
        Else
            RealWidth = Width
        End If
    End Function
    Public Function BotX() As Double
        ' Right edge: the exact left X plus the exact width, less the wet-set trim, rounded once
        ' at the end. For example, TopX 0, width 12 and TypeSet 1 give 11.5.
        BotX = System.Math.Round(_topX + _width - IIf(TypeSet = 1, wetsetContract, 0), Precision - 1)
    End Function
    Public Function BotY() As Double
        ' Y decreases downward from the top edge, so TopY 0 with height 12 gives -12, or -11.5
        ' when wet-set.
        BotY = System.Math.Round(_topY - _height + IIf(TypeSet = 1, wetsetContract, 0), Precision - 1)
    End Function
    ''' <summary>
    ''' The _size label is not touched, so it still shows the dimensions the tile was created with.
    ''' </summary>
    Public Sub Scale12()
        If Not _scaled Then
            _scaled = True
            _width /= 12
            _height /= 12
            _topX /= 12
            _topY /= 12
        End If
    End Sub
    ''' <summary>
    ''' Corners are returned top-left, bottom-left, bottom-right, top-right. DrawTile builds its
    ''' closed outline in this order.
    ''' </summary>
    Public Sub GetVertices(ByRef v1 As Autodesk.AutoCAD.Geometry.Point2d, ByRef v2 As Autodesk.AutoCAD.Geometry.Point2d, ByRef v3 As Autodesk.AutoCAD.Geometry.Point2d, ByRef v4 As Autodesk.AutoCAD.Geometry.Point2d)
        v1 = New Autodesk.AutoCAD.Geometry.Point2d(TopX, TopY)
        v2 = New Autodesk.AutoCAD.Geometry.Point2d(TopX, BotY)
        v3 = New Autodesk.AutoCAD.Geometry.Point2d(BotX, BotY)
        v4 = New Autodesk.AutoCAD.Geometry.Point2d(BotX, TopY)
    End Sub
    ''' <summary>
    ''' Same corner order as the 2D overload, at Z = 0. The boundary test and the leader placement
    ''' use these points.
    ''' </summary>
    Public Sub GetVertices(ByRef v1 As Autodesk.AutoCAD.Geometry.Point3d, ByRef v2 As Autodesk.AutoCAD.Geometry.Point3d, ByRef v3 As Autodesk.AutoCAD.Geometry.Point3d, ByRef v4 As Autodesk.AutoCAD.Geometry.Point3d)
        v1 = New Autodesk.AutoCAD.Geometry.Point3d(TopX, TopY, 0)
        v2 = New Autodesk.AutoCAD.Geometry.Point3d(TopX, BotY, 0)
        v3 = New Autodesk.AutoCAD.Geometry.Point3d(BotX, BotY, 0)
        v4 = New Autodesk.AutoCAD.Geometry.Point3d(BotX, TopY, 0)
    End Sub
    Public ReadOnly Property Size As String
        Get
            Size = _size
        End Get
    End Property
    ''' <summary>
    ''' The position starts at 0,0 until TopX and TopY are assigned. The label joins two table
    ''' strings with the width and height exactly as passed.
    ''' </summary>
    Friend Sub New(ByVal NewWidth As Double, ByVal NewHeight As Double, ByVal NewTypeSet As Integer, ByVal NewLayout As AngleGeometry.TileLayout)
        _size = StringData.StringTable.GetString39() & NewWidth.ToString() & StringData.StringTable.GetString36() & NewHeight.ToString()
        _height = NewHeight
        _width = NewWidth
        TypeSet = NewTypeSet
        _layout = NewLayout
    End Sub
    ''' <summary>
    ''' Copies the label, the rounded dimensions and TypeSet only. Position, layout, colour, origin
    ''' and the scaled flag keep their current values.
    ''' </summary>
    Friend Sub CopyFrom(ByVal NewTile As FlagStone)
        _size = NewTile.Size
        _height = NewTile.Height
        _width = NewTile.Width
        TypeSet = NewTile.TypeSet
    End Sub
    ''' <summary>
    ''' Passes the rounded Width and Height, so the clone's label is rebuilt from those numbers. The
    ''' clone's _scaled flag starts False whatever the source's state.
    ''' </summary>
    Friend Function Clone(Optional ByVal NewLayout As AngleGeometry.TileLayout = Nothing) As FlagStone
        If NewLayout Is Nothing Then
            NewLayout = GetLayout
        End If
        Dim TempNewTile As New FlagStone(Width, Height, TypeSet, NewLayout)
        TempNewTile.TopX = TopX
        TempNewTile.TopY = TopY
        TempNewTile.ColorCode = ColorCode
        If _origin Is Nothing Then
            TempNewTile._origin = Me
        Else
            TempNewTile._origin = _origin
        End If
        Return TempNewTile
    End Function
    ''' <summary>
    ''' First rejects pairs separated on either axis. It then tests, in order: this tile's bottom on
    ''' the other's top (this above), this top on the other's bottom, this right edge on the other's
    ''' left, and this left edge on the other's right. Each case is refined by whether the two
    ''' tiles' other edges also match. Example: this at TopX 0, TopY 10, size 4x5 (bottom 5) against
    ''' the other at TopX 0, TopY 5, width 4 gives Ver_TopFit. Overlapping tiles with no shared edge
    ''' fall through to None.
    ''' </summary>
    Public Function GetRelativePositionTo(ByVal other As FlagStone) As TileRelativePosition
        Dim Bot1X As Double, Bot1Y As Double
        Dim Bot2X As Double, Bot2Y As Double
        Bot1X = BotX() : Bot1Y = BotY()
        Bot2X = other.BotX() : Bot2Y = other.BotY()
        If Bot1Y > other.TopY Or TopY < other.BotY Or TopX > Bot2X Or Bot1X < other.TopX Then
            GetRelativePositionTo = TileRelativePosition.None
        ElseIf Bot1Y = other.TopY Then
            If TopX = other.TopX Then
                If Bot1X = Bot2X Then
                    GetRelativePositionTo = TileRelativePosition.Ver_TopFit
                Else
                    GetRelativePositionTo = TileRelativePosition.Ver_TopLeft
                End If
            Else
                If Bot1X = Bot2X Then
                    GetRelativePositionTo = TileRelativePosition.Ver_TopRight
                Else
                    GetRelativePositionTo = TileRelativePosition.VerTop
                End If
            End If
        ElseIf TopY = Bot2Y Then
            If TopX = other.TopX Then
                If Bot1X = Bot2X Then
                    GetRelativePositionTo = TileRelativePosition.Ver_BotFit
                Else
                    GetRelativePositionTo = TileRelativePosition.Ver_BotLeft
                End If
            Else
                If Bot1X = Bot2X Then
                    GetRelativePositionTo = TileRelativePosition.Ver_BotRight
                Else
                    GetRelativePositionTo = TileRelativePosition.VerBot
                End If
            End If
        ElseIf Bot1X = other.TopX Then
            If TopY = other.TopY Then
                If Bot1Y = Bot2Y Then
                    GetRelativePositionTo = TileRelativePosition.Horz_LeftFit
                Else
                    GetRelativePositionTo = TileRelativePosition.Horz_TopLeft
                End If
            Else
                If Bot1Y = Bot2Y Then
                    GetRelativePositionTo = TileRelativePosition.Horz_BotLeft
                Else
                    GetRelativePositionTo = TileRelativePosition.HorzLeft
                End If
            End If
        ElseIf TopX = Bot2X Then
            If TopY = other.TopY Then
                If Bot1Y = Bot2Y Then
                    GetRelativePositionTo = TileRelativePosition.Horz_RightFit
                Else
                    GetRelativePositionTo = TileRelativePosition.Horz_TopRight
                End If
            Else
                If Bot1Y = Bot2Y Then
                    GetRelativePositionTo = TileRelativePosition.Horz_BotRight
                Else
                    GetRelativePositionTo = TileRelativePosition.HorzRight
                End If
            End If
        Else
            GetRelativePositionTo = TileRelativePosition.None
        End If
    End Function
    ''' <summary>
    ''' For the vertical-contact codes, swapping the two tiles negates the value, e.g. Ver_TopLeft
    ''' becomes Ver_BotLeft. The aligned horizontal codes instead pair Left with Right, e.g.
    ''' Horz_TopLeft becomes Horz_TopRight.
    ''' </summary>
    Public Enum TileRelativePosition As Integer
        None = 0
        VerTop = 1
        VerBot = -1
        HorzLeft = 2
        HorzRight = -2
        Ver_TopLeft = 3
        Ver_BotLeft = -3
        Ver_TopRight = 4
        Ver_BotRight = -4
        Horz_TopLeft = 5
        Horz_BotLeft = -5
        Horz_TopRight = 6
        Horz_BotRight = -6
        Ver_TopFit = 7
        Ver_BotFit = -7
        Horz_LeftFit = 8
        Horz_RightFit = -8
    End Enum
End Class
End Namespace

Namespace AngleGeometry
''' <summary>
''' Startup must run before the FlagStone command, because it assigns the shared License that the
''' command checks.
''' </summary>
Friend Class LicenseManager
    Public Shared License As FENROTOR_World.License
    Public Shared Sub Reset()

    End Sub
    Public Shared Sub Startup()
        InitializeLicense()
        ' The banner goes to the current document's editor, so it is skipped when no document is
        ' open.
        If JTBW_AutoCAD.Commons1.ThisDocument() IsNot Nothing Then NotifyStartup()
    End Sub
    Private Shared Sub NotifyStartup()
        JTBW_AutoCAD.Commons1.ThisEditor().WriteMessage(StringData.StringTable.GetString40() & GetAssemblyInfo.ProductName & " v" & GetAssemblyInfo.Version.ToString & StringData.StringTable.GetString42() & GetAssemblyInfo.CompanyName & vbLf)
    End Sub
    Private Shared Sub InitializeLicense()
        JTBW_AutoCAD.Commons1.Activate(StringData.StringTable.GetString44())
        Toolbox.Commons1.Activate(StringData.StringTable.GetString44())
        ' The trial is limited to 30 days counted automatically from installation. The AutoCAD COM
        ' application object and the assembly's product name and version are passed to the
        ' license.
        License = FENROTOR_World.License.NewLicense(New FENROTOR_World.LicenseOptions With {.AppPath = My.Application.Info.DirectoryPath,
                                                                                  .iCode = My.Resources.str_iCode,
                                                                                  .ProductName = GetAssemblyInfo.ProductName,
                                                                                  .ProductVersion = GetAssemblyInfo.Version,
                                                                                  .AcadAppCOM = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication,
                                                                                  .SpecialKey = My.Resources.str_licKey,
                                                                                  .TrialMode = FENROTOR_World.License.TrialMode.DayLimitAutoCountFromInstallation,
                                                                                  .TrialLimit = 30
                                                                                  }, StringData.StringTable.GetString44())
    End Sub
    ''' <summary>
    ''' Builds a new AssemblyInfo on every call from the executing assembly, which supplies the
    ''' product name, version and company name.
    ''' </summary>
    Friend Shared Function GetAssemblyInfo() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function
End Class
End Namespace
