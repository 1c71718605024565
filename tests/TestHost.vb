Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

' The stand-in drawing, the console and the static state of the plug-in are shared by every test.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the plug-in's steps as the host does: answers typed on the command line come from Console.In,
''' what it prints is caught, and each window that opens is handed to a handler on a timer that
''' ticks inside the window's modal loop.
''' </summary>
Friend Module TestHost
    Friend Class Session
        Public Output As String
        Public ReadOnly Captions As New List(Of String)
    End Class

    ''' <summary>
    ''' Without a handler, each window is closed with its OK button.
    ''' </summary>
    Function Run(ByVal input As String, ByVal action As Action, Optional ByVal onForm As Action(Of Form) = Nothing) As Session
        Dim session As New Session()
        Dim output As New IO.StringWriter()
        Dim oldOut As IO.TextWriter = Console.Out, oldIn As IO.TextReader = Console.In
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       If form.Visible AndAlso handled.Add(form) Then
                                           session.Captions.Add(form.Text)
                                           If onForm Is Nothing Then Click(form, "OK") Else onForm(form)
                                       End If
                                   Next
                               End Sub
        Console.SetOut(output)
        Console.SetIn(New IO.StringReader(input))
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        session.Output = output.ToString()
        Return session
    End Function

    Sub Click(ByVal form As Control, ByVal buttonText As String)
        For Each control As Control In form.Controls
            If TypeOf control Is Button AndAlso control.Text = buttonText Then CType(control, Button).PerformClick() : Return
            Click(control, buttonText)
        Next
    End Sub

    Function CallPrivate(ByVal name As String, ParamArray args As Object()) As Object
        Return GetType(BribeVo.md_Commands).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Draws a closed outline through the points given as x, y pairs, in feet.
    ''' </summary>
    Function AddOutline(ParamArray xy As Double()) As ObjectId
        Dim outline As New Polyline With {.Closed = True}
        For i As Integer = 0 To xy.Length - 1 Step 2
            outline.AddVertexAt(outline.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        Return AddEntity(outline)
    End Function

    Function AddEntity(ByVal entity As Entity) As ObjectId
        Dim db As Database = JTBW_AutoCAD.Commons1.ThisDatabase()
        Using trans As New Transaction(db)
            CType(trans.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord).AppendEntity(entity)
            trans.AddNewlyCreatedDBObject(entity, True)
            trans.Commit()
        End Using
        Return entity.ObjectId
    End Function

    ' The entities of the drawing whose handle is above the one given, in the order drawn.
    Function EntitiesAfter(ByVal handle As Long) As List(Of Entity)
        Dim db As Database = JTBW_AutoCAD.Commons1.ThisDatabase()
        Using trans As New Transaction(db)
            Return CType(trans.GetObject(db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord).
                Where(Function(id) id.Handle > handle).Select(Function(id) CType(trans.GetObject(id, OpenMode.ForRead), Entity)).ToList()
        End Using
    End Function
End Module
