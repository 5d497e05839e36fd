' Connects to a running Rhino instance over COM, edits the control points of the first surface the
' script object returns, and rebuilds that surface as a new NURBS surface. Main stores the script
' object in the shared field rs, then runs initProc and shfGen, which both depend on it. initProc
' loads the points into dicPt, shifts points 18 through 23, and hands the edited array to
' GenSurface. readFile and movePts build keyed point dictionaries from a text file and from an
' offset vector.
Imports Microsoft.VisualBasic

Module SurfaceMod

    ''' <summary>
    ''' rs is late-bound, and Main must set it before any other routine runs, because every Rhino
    ''' call goes through it.
    ''' </summary>
    Dim objR, rs As Object, strDoc As String
    ''' <summary>
    ''' Keys are each point's zero-based position in the SurfacePoints array. Clearing the
    ''' dictionary before filling it prevents duplicate-key errors if initProc runs again.
    ''' </summary>
    Dim dicPt As New Dictionary(Of Integer, System.Array)
    Public Sub initProc()


        Dim pt As Object, ob As Object, pc As Object
        Try


            ob = rs.ObjectsByType(8)(0)
            Console.Write("The Active Surface Name is " + rs.ObjectName(ob.ToString).ToString + vbCrLf)

            pt = rs.SurfacePoints(ob.ToString)
            pc = rs.SurfacePointCount(ob.ToString)

            ' The point count is expected as a two-element array, giving the counts in the two
            ' surface directions.
            If IsArray(pc) Then

                Console.WriteLine("Number of points=(" + pc.GetValue(0).ToString + "," + pc.GetValue(1).ToString + ")")
            Else

                Console.WriteLine("error in points")
            End If

        Catch e As Exception

            Console.Write("Error on obtaining surface points" + vbCrLf + e.ToString)
            Console.Read()
            ' Leaving here skips the edit, so the later blocks never run with an unread pt or ob.
            Exit Sub

        End Try


        Try
            Dim iCnt As Integer = 0
            dicPt.Clear()
            For Each item As Array In pt
                dicPt.Add(iCnt, item)
                Console.WriteLine(dicPt(iCnt).GetValue(0).ToString)
                iCnt += 1
            Next

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
        Try
            ' The loop covers indices 18 to 23, so six points move. For example, (100,0,0) becomes
            ' (-2400,0,0), and each moved point is labelled with its index.
            Dim inc As Integer = 18
            Dim ptAdd(2) As Double

            ptAdd(2) = 0
            ptAdd(1) = 0
            ptAdd(0) = -2500

            Do

                pt(inc) = rs.PointAdd(pt(inc), ptAdd)
                rs.AddTextDot(CStr(inc), pt.GetValue(inc))

                inc += 1
            Loop Until inc = 24
            ' The new surface is added alongside the original, which is left unchanged.
            GenSurface(ob, pt)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try

        readFile()
        Console.Read()

    End Sub

    Public Sub GenSurface(obsrf As Object, pts As Object)

        If Not IsNothing(obsrf) Then

            ' Count, knots and degree are copied from obsrf, so only the points differ from the
            ' source surface. When pts is Nothing, the original points are used.
            Dim pc As Object = rs.SurfacePointCount(obsrf.ToString)
            If IsNothing(pts) Then pts = rs.SurfacePoints(obsrf.ToString)
            Dim kts As Object = rs.SurfaceKnots(obsrf.ToString), deg As Object
            Dim nb As Object
            deg = rs.SurfaceDegree(obsrf.ToString)
            nb = rs.AddNurbsSurface(pc, pts, kts(0), kts(1), deg)

            If Not IsNothing(nb) Then rs.SelectObject(nb.ToString)

        End If
    End Sub
    Sub Main()
        Dim str As String = "This program connects to the Rhino and modifies the surface as per optimization programs requirement." _
            + "Make sure that the required surface file is open in the rhino." + vbCrLf
        Console.Write(str)
        ' With Resume Next, failures set Err instead of throwing, which is why Err.Number is
        ' checked after each call.
        On Error Resume Next
        objR = CreateObject("Rhino5x64.Interface")
        If Err.Number <> 0 Then
            Console.Write("Error in Connecting to Rhinocerous")
        Else
            Console.Write("Rhinocerous successfully connected...." + vbCrLf)
            objR.Visible = True
        End If

        ' Up to ten attempts spaced 500 ms apart give Rhino about five seconds to expose its
        ' script object.
        For itry As Integer = 0 To 9

            rs = objR.GetScriptObject
            If Err.Number <> 0 Then
                Err.Clear()
                System.Threading.Thread.Sleep(500)
            Else
                strDoc = rs.DocumentName
                Console.Write("Connected to Script Object..." + vbCrLf)
                Console.Write("Active Document is " + strDoc + vbCrLf)
                Exit For
            End If

        Next


        If IsNothing(rs) Then
            Console.Write("Error")
            System.Threading.Thread.Sleep(500)
            End
        End If


        initProc()
        shfGen()

    End Sub

    ''' <summary>
    ''' Returns a new dictionary with the same keys, where each coordinate has the matching vect
    ''' component added; for example, (1,2,3) plus (0,0,5) gives (1,2,8). vect needs at least as
    ''' many components as each point.
    ''' </summary>
    Public Function movePts(_dic As Dictionary(Of Integer, System.Array), vect As Array) As Object

        Dim _dicNew As New Dictionary(Of Integer, Array)
        For Each kv As KeyValuePair(Of Integer, System.Array) In _dic
            Dim ar(kv.Value.Length - 1) As Double
            For i As Integer = 0 To ar.Length - 1
                ar(i) = kv.Value.GetValue(i) + vect.GetValue(i)
            Next
            _dicNew.Add(kv.Key, ar)
        Next
        Return _dicNew

    End Function


    Public Function readFile() As Object
        Dim lstmain As New List(Of String)
        Dim di As New Dictionary(Of Integer, System.Array)
        Try
            Using strFile As New System.IO.StreamReader("tst.txt")
                Dim lstr As String = strFile.ReadLine()
                Do Until lstr Is Nothing
                    lstmain.Add(lstr)
                    lstr = strFile.ReadLine()
                Loop
            End Using


            For Each it As String In lstmain
                Dim ar(2) As Double
                ' Each line must be key,x,y,z. A duplicate key throws, and di is then returned
                ' holding only the lines added before it.
                Dim str As Object = it.Split(",")
                ar(0) = str(1)
                ar(1) = str(2)
                ar(2) = str(3)

                di.Add(str(0), ar)
                Console.WriteLine(di(str(0)).GetValue(0).ToString)

            Next

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.ToString)
        End Try
        Return di

    End Function

    Sub shfGen()

        Console.WriteLine("Sending Python Script to Rhino......")
        Console.WriteLine("Please Wait....")
        ' Command returns whether genoff.py ran, and that result chooses the message below.
        Dim ret As Boolean = rs.Command("! _-RunPythonScript genoff.py")


        If ret Then
            Console.WriteLine("Command ran successfully... Your *@$$ is saved")
            System.Threading.Thread.Sleep(2000)
        Else
            Console.WriteLine("Something went wrong.. You gotta move your ****")
        End If

    End Sub

End Module
