' The host example: it does the CAD host's part and no more. Host.exe PLUGIN.dll DRAWING.txt reads
' the drawing (one closed outline a line, as x,y pairs in feet) into the active document's model
' space, loads the plug-in as the host's NETLOAD does, starts it, then runs the commands typed on
' standard input and lists the drawing after each.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Main returns 2 when it is not given exactly two arguments, and 0 once standard input ends; an
''' exception from parsing, loading or a command is not caught here and ends the run.
''' </summary>
Module Host
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: Host.exe PLUGIN.dll DRAWING.txt")
            Return 2
        End If
        Dim database As Database = Application.DocumentManager.MdiActiveDocument.Database
        Using trans As New Transaction(database)
            Dim space As BlockTableRecord = trans.GetObject(database.CurrentSpaceId, OpenMode.ForWrite)
            ' Each non-blank line becomes one closed polyline. Pairs are split on spaces, and x
            ' from y on the comma, so "0,0 10,0 10,5" gives three vertices; a pair without a comma
            ' makes xy(1) throw.
            For Each line As String In IO.File.ReadAllLines(args(1))
                If line.Trim() = "" Then Continue For
                Dim outline As New Polyline With {.Closed = True}
                For Each pair As String In line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim xy As String() = pair.Split(","c)
                    ' Inserting at NumberOfVertices appends, so vertices keep the order they have
                    ' in the file. The invariant culture makes "1.5" parse the same on every
                    ' machine.
                    outline.AddVertexAt(outline.NumberOfVertices, New Point2d(Double.Parse(xy(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(xy(1), Globalization.CultureInfo.InvariantCulture)), 0, 0, 0)
                Next
                space.AppendEntity(outline)
                trans.AddNewlyCreatedDBObject(outline, True)
            Next
            ' Commit has to come before the Using block ends: the transaction's Dispose takes
            ' uncommitted new objects out of the drawing again.
            trans.Commit()
        End Using
        ListDrawing(database)

        Dim plugin As Reflection.Assembly = Reflection.Assembly.LoadFrom(args(0))
        Dim commands As New Dictionary(Of String, Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Dim starts As New List(Of IExtensionApplication)
        ' Every concrete type implementing IExtensionApplication is created once, and every method
        ' carrying CommandMethod is registered under its GlobalName. Names compare
        ' case-insensitively, so a later duplicate replaces an earlier one.
        For Each type As Type In plugin.GetTypes()
            If GetType(IExtensionApplication).IsAssignableFrom(type) AndAlso Not type.IsAbstract Then starts.Add(CType(Activator.CreateInstance(type), IExtensionApplication))
            For Each method As Reflection.MethodInfo In type.GetMethods()
                For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    commands(command.GlobalName) = method
                Next
            Next
        Next
        ' All Initialize calls run before the first command is read, so what a start sets up
        ' exists before any command uses it.
        For Each start As IExtensionApplication In starts
            start.Initialize()
        Next

        Do
            Console.Write(vbLf & "Command: ")
            Dim name As String = Console.ReadLine()
            If name Is Nothing Then Exit Do
            name = name.Trim()
            If name = "" Then Continue Do
            Dim method As Reflection.MethodInfo = Nothing
            If commands.TryGetValue(name, method) Then
                ' A static command is invoked without an instance. Any other command gets a new
                ' instance through its parameterless constructor on each call, so instance fields
                ' do not carry over from one command to the next. No arguments are passed.
                method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType)), Nothing)
                ListDrawing(database)
            Else
                Console.WriteLine("Unknown command """ & name & """.")
            End If
        Loop
        ' Terminate runs only after standard input ends, on the same instances that were
        ' initialized.
        For Each start As IExtensionApplication In starts
            start.Terminate()
        Next
        Console.WriteLine()
        Return 0
    End Function

    ''' <summary>
    ''' One line an entity: handle, type, colour, and a polyline's vertices or a leader's text.
    ''' </summary>
    Private Sub ListDrawing(ByVal database As Database)
        Console.WriteLine()
        Using trans As New Transaction(database)
            For Each id As ObjectId In CType(trans.GetObject(database.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                Dim entity As Entity = trans.GetObject(id, OpenMode.ForRead)
                Dim details As String = ""
                If TypeOf entity Is Polyline Then
                    Dim outline As Polyline = entity
                    For i As Integer = 0 To outline.NumberOfVertices - 1
                        details &= String.Format(Globalization.CultureInfo.InvariantCulture, " {0},{1}", outline.GetPoint3dAt(i).X, outline.GetPoint3dAt(i).Y)
                    Next
                ElseIf TypeOf entity Is MLeader Then
                    details = " " & CType(entity, MLeader).MText.Contents
                End If
                ' The id prints as the hexadecimal handle that GetSelection parses. Model space
                ' takes handle 1, so the first outline read prints as "2 LWPOLYLINE colour 256 0,0
                ' 10,0 10,5".
                Console.WriteLine(id.ToString() & " " & entity.DxfName & " colour " & entity.ColorIndex & details)
            Next
        End Using
    End Sub
End Module
