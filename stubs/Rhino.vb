' Stand-in for Rhino 5's COM automation, not a CAD system. Its document is the plain-text file named by
' RHINO_DOC (the README gives its layout), held in memory; each change it makes is printed as one line.
<System.Runtime.InteropServices.ProgId("Rhino5x64.Interface")>
Public Class RhinoInterface
    ''' <summary>
    ''' Setting this property shows no window in this stub, whereas in Rhino it shows or hides the
    ''' application window.
    ''' </summary>
    Public Property Visible As Boolean

    ''' <summary>
    ''' In this stub the returned script object never attaches to a running Rhino; it loads the file
    ''' named by RHINO_DOC instead.
    ''' </summary>
    Public Function GetScriptObject() As Object
        Return New RhinoScript(Environment.GetEnvironmentVariable("RHINO_DOC"))
    End Function
End Class

Public Class RhinoObject
    Public Type As Integer, Name As String, Points As Double()()
    Public Count, Degree As Integer(), Knots As Double()()
End Class

Public Class RhinoScript
    Dim objects As New Dictionary(Of String, RhinoObject)
    Public ReadOnly DocumentName As String

    ' The document: the surface's name; "countU,countV"; "degreeU,degreeV"; U knots; V knots; then "x,y,z" a point.
    Public Sub New(path As String)
        If String.IsNullOrEmpty(path) Then Exit Sub
        DocumentName = IO.Path.GetFileName(path)
        Dim lines As String() = IO.File.ReadAllLines(path).Where(Function(l) l.Trim() <> "").ToArray()
        Dim surface As New RhinoObject With {.Type = 8, .Name = lines(0), .Count = Ints(lines(1)),
            .Degree = Ints(lines(2)), .Knots = {Nums(lines(3)), Nums(lines(4))}}
        surface.Points = lines.Skip(5).Select(Function(l) Nums(l)).ToArray()
        Add(surface)
    End Sub

    ' A copy of an array of numbers, or of a comma-separated line of them.
    Shared Function Nums(values As Object) As Double()
        If TypeOf values Is String Then values = values.Split(","c)
        Return CType(values, IEnumerable).Cast(Of Object).Select(Function(v) CDbl(v)).ToArray()
    End Function

    Shared Function Ints(values As Object) As Integer()
        Return Nums(values).Select(Function(v) CInt(v)).ToArray()
    End Function

    Function Add(o As RhinoObject) As String
        Dim id As String = Guid.NewGuid().ToString()
        objects.Add(id, o)
        Console.WriteLine("Rhino: added " & If(o.Type = 8, "surface ", "text dot ") & o.Name & " " & id & ": " &
                          String.Join(" ", o.Points.Select(Function(p) String.Join(",", p))))
        Return id
    End Function

    Public Function ObjectsByType(type As Integer) As Object
        If DocumentName Is Nothing Then Return Nothing
        Return objects.Keys.Where(Function(id) objects(id).Type = type).ToArray()
    End Function

    Public Function ObjectName(id As String) As Object
        Return objects(id).Name
    End Function

    Public Function SurfacePoints(id As String) As Object
        Return objects(id).Points.Select(Function(p) CObj(Nums(p))).ToArray()
    End Function

    Public Function SurfacePointCount(id As String) As Object
        Return objects(id).Count.Clone()
    End Function

    Public Function SurfaceDegree(id As String) As Object
        Return objects(id).Degree.Clone()
    End Function

    Public Function SurfaceKnots(id As String) As Object
        Return objects(id).Knots.Select(Function(k) CObj(k.Clone())).ToArray()
    End Function

    Public Function PointAdd(a As Object, b As Object) As Object
        Return New Double() {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
    End Function

    Public Function AddTextDot(text As String, pt As Object) As Object
        Return Add(New RhinoObject With {.Type = 8192, .Name = text, .Points = {Nums(pt)}})
    End Function

    Public Function AddNurbsSurface(count As Object, points As Object, knotsU As Object, knotsV As Object, degree As Object) As Object
        Dim c As Integer() = Ints(count), d As Integer() = Ints(degree)
        If points.Length <> c(0) * c(1) OrElse knotsU.Length <> c(0) + d(0) - 1 OrElse knotsV.Length <> c(1) + d(1) - 1 Then Return Nothing
        Return Add(New RhinoObject With {.Type = 8, .Count = c, .Degree = d, .Knots = {Nums(knotsU), Nums(knotsV)},
            .Points = CType(points, IEnumerable).Cast(Of Object).Select(Function(p) Nums(p)).ToArray()})
    End Function

    Public Function SelectObject(id As String) As Boolean
        If Not objects.ContainsKey(id) Then Return False
        Console.WriteLine("Rhino: selected " & id)
        Return True
    End Function

    ' "! _-RunPythonScript NAME" runs when the file NAME is in the working folder; no other command is known.
    Public Function Command(line As String) As Boolean
        Dim script As String = line.Replace("! _-RunPythonScript ", "")
        Dim ran As Boolean = script <> line AndAlso IO.File.Exists(script)
        Console.WriteLine("Rhino: command " & line & If(ran, " ran", " failed"))
        Return ran
    End Function
End Class
