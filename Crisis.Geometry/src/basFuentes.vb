Public Module basFuentes

    ''' <summary>
    ''' Circumcentre (x0,y0) of the triangle (x1,y1),(x2,y2),(x3,y3), with rsq the squared radius.
    ''' For (0,0),(2,0),(0,2) the centre is (1,1) and rsq is 2.
    ''' </summary>
    Public Sub Circum(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, _
                    ByRef x3 As Double, ByRef y3 As Double, ByRef x0 As Double, ByRef y0 As Double, _
                    ByRef rsq As Double)

        Dim ax As Double
        Dim ay As Double
        Dim bx As Double
        Dim cx As Double
        Dim cy As Double
        Dim dx As Double
        Dim dy As Double
        Dim ex As Double
        Dim ey As Double
        Dim fx As Double
        Dim fy As Double
        Dim gx As Double
        Dim gy As Double
        Dim hx As Double
        Dim hy As Double

        ' These -999 values are left in place for collinear points, so callers read rsq = -999 as
        ' a degenerate triple.
        x0 = -999
        y0 = -999
        rsq = -999

        ax = (x1 + x3) / 2
        ay = (y1 + y3) / 2
        dx = (x3 - x1)
        dy = (y3 - y1)
        hx = (x1 + x2) / 2
        hy = (y1 + y2) / 2
        cx = (x2 - x1)
        cy = (y2 - y1)
        ' Check that the triangle is indeed non-degenerate

        bx = dx * cy - cx * dy
        ' bx is zero when the edges from point 1 to points 2 and 3 are parallel, which includes
        ' repeated points.
        If bx = 0 Then Exit Sub

        gx = ay * dy + ax * dx
        gy = hy * cy + hx * cx
        ex = gx * cy - gy * dy
        fy = gx * cx - gy * dx

        x0 = ex / bx
        y0 = -fy / bx
        ' The centre is now known, but now calcuate the square of
        ' the radius of the circle. If only the position of the
        ' centre is required this can be omitted.
        ex = x1 - x0
        fx = x2 - x0
        gx = x3 - x0
        ey = y1 - y0
        fy = y2 - y0
        gy = y3 - y0
        hx = ex * ex + ey * ey
        hy = fx * fx + fy * fy
        cx = gx * gx + gy * gy

        rsq = hx
    End Sub

    ' check the Delaunay triangulation
    ' With SoloTriangulo set, a point bars the triangle only when it lies inside it or on its
    ' edges, not merely inside its circumcircle.
    Friend Sub Delaunay(ByRef N As Integer, ByRef Ixy() As Short, ByRef xy(,) As Double, _
                        ByRef j1 As Short, ByRef j2 As Short, ByRef j3 As Short, ByRef idel As Short, _
                        Optional ByVal SoloTriangulo As Boolean = False)

        Dim x0 As Double
        Dim y0 As Double
        Dim rsq As Double
        Dim delx As Double
        Dim dely As Double
        Dim dsq As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim x3 As Double
        Dim y1 As Double
        Dim y2 As Double
        Dim y3 As Double
        Dim dcx As Double
        Dim dcy As Double
        Dim ecx As Double
        Dim ecy As Double
        Dim fcx As Double
        Dim fcy As Double
        Dim dsx As Double
        Dim dsy As Double
        Dim esx As Double
        Dim esy As Double
        Dim fsx As Double
        Dim fsy As Double
        Dim area As Double
        Dim barea As Double
        Dim carea As Double
        Dim darea As Double
        Dim i As Integer
        Dim j As Integer

        ' x1, y1 to x3, y3 are the coordinates of j1, j2 and j3: row 1 of xy is x and row 2 is y.
        x1 = xy(1, j1)
        x2 = xy(1, j2)
        x3 = xy(1, j3)
        y1 = xy(2, j1)
        y2 = xy(2, j2)
        y3 = xy(2, j3)

        dcx = x3 - x2
        ecx = x1 - x3
        fcx = x2 - x1
        dsx = x3 + x2
        esx = x1 + x3
        fsx = x2 + x1
        dcy = y3 - y2
        ecy = y1 - y3
        fcy = y2 - y1
        dsy = y3 + y2
        esy = y1 + y3
        fsy = y2 + y1
        ' Check that the triangle is indeed non-degenerate
        barea = dcx * dsy - dcy * dsx
        carea = ecx * esy - ecy * esx
        darea = fcx * fsy - fcy * fsx
        ' This is the signed area by the trapezoid rule, positive when j1, j2, j3 run
        ' counter-clockwise; for (0,0),(2,0),(0,2) it is 2.
        area = -(barea + carea + darea) / 4

        If area < 0 Then
            idel = 5
        End If

        If area = 0 Then
            idel = 4
        End If

        If area > 0 Then
            idel = 3
        End If
        ' Check that the point (x,y) is not in the circumcircle formed
        '  from  the three selected points x1,x2,x3 and y1,y2,y3.
        Call Circum(x1, y1, x2, y2, x3, y3, x0, y0, rsq)

        ' Clockwise (5) and collinear (4) triples stop here, so only counter-clockwise triangles
        ' reach the circle test.
        If idel > 3 Then
            Exit Sub
        End If

        ' Check that the three selected points are nondegenerate
        If rsq = -999 Then

        Else
            ' Loop to test every mesh point against the circumcircle just calculated.
            ' i.e. does it lie inside the circumcircle?
            For j = 1 To N
                i = Ixy(j)
                ' Do not test the mesh points were used to form the circumcircle
                ' Otherwise we are checking the validity of the circumcircle.
                If xy(1, i) = xy(1, j1) And xy(2, i) = xy(2, j1) Then GoTo jcontinue
                If xy(1, i) = xy(1, j2) And xy(2, i) = xy(2, j2) Then GoTo jcontinue
                If xy(1, i) = xy(1, j3) And xy(2, i) = xy(2, j3) Then GoTo jcontinue

                delx = xy(1, i) - x0
                dely = xy(2, i) - y0
                dsq = delx * delx + dely * dely

                If dsq < rsq And Not SoloTriangulo Then GoTo isinsidecircum
                ' Left of (or on) all three edges of the counter-clockwise triangle j1, j2, j3.
                If SoloTriangulo And fcx * (xy(2, i) - y1) >= fcy * (xy(1, i) - x1) _
                    And dcx * (xy(2, i) - y2) >= dcy * (xy(1, i) - x2) _
                    And ecx * (xy(2, i) - y3) >= ecy * (xy(1, i) - x3) Then GoTo isinsidecircum
                If dsq = rsq Then idel = 2
jcontinue:
            Next
            idel = 1
            '  Mesh point is outside the circumcircle.

            Exit Sub
        End If

isinsidecircum:

        idel = 3
        '  Mesh point is inside the circumcircle.

        Exit Sub
    End Sub

    ' xy holds all of the vertices.

    Public Sub Deldivide(ByRef N As Short, ByRef Ixy() As Short, ByRef xy(,) As Double, ByRef m As Integer, _
                          ByRef ixy3(,) As Short)

        ' Each pass clips one triangle into column m, so N vertices give N - 2 triangles; 5
        ' vertices give 3. Ixy is consumed, with its entries zeroed as vertices go. The ring must
        ' run counter-clockwise. When no ear passes the circumcircle test, the first ear holding no
        ' other vertex is clipped; when there is none either, as a clockwise ring can leave, the
        ' passes stop, leaving column m and the later ones empty.
        Dim n1 As Integer
        m = 0

        For n1 = N To 3 Step -1
            m = m + 1
            ' n1 is passed in parentheses so it goes as a copy, and Delsplit's changes to N leave
            ' the loop counter alone.
            Call Delsplit((n1), Ixy, xy, ixy3, m)
            ' A clipped vertex leaves Ixy(n1) zeroed.
            If Ixy(n1) <> 0 Then Call Delsplit((n1), Ixy, xy, ixy3, m, True)
            If Ixy(n1) <> 0 Then Exit For
        Next
    End Sub

    Friend Sub Delsplit(ByRef N As Integer, ByRef Ixy() As Short, ByRef xy(,) As Double, ByRef ixy3(,) As Short, _
                        ByRef Ncol As Integer, Optional ByVal SoloTriangulo As Boolean = False)

        ' At most one triangle is clipped per call: the first vertex whose triangle with its two
        ' neighbours passes Delaunay (given SoloTriangulo). With three vertices left, the last
        ' triangle is taken without a test.
        Dim idel As Short
        Dim j As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim j1 As Short
        Dim j2 As Short
        Dim j3 As Short
        Dim k1 As Short
        Dim k2 As Short
        Dim k3 As Short
        Dim i4 As Integer

        If N = 3 Then
            ixy3(1, Ncol) = Ixy(1)
            ixy3(2, Ncol) = Ixy(2)
            ixy3(3, Ncol) = Ixy(3)
            Ixy(1) = 0
            Ixy(2) = 0
            Ixy(3) = 0
            N = 0

        Else
            '   loop around all the points, making triangles of every three vertices
            ' if the circumsquare of that  triangle formed from the three vertices
            ' contains no other mesh points,  then list the triangle in array ixy3
            ' (triangle counter N is incremented for each triangle made)
            ' and discard the middle vertex point, while decrementing N by 1
            For j = 1 To N
                i1 = j - 1

                ' Neighbours wrap around the ring; with N = 5, j = 1 gives (5, 1, 2) and j = 5
                ' gives (4, 5, 1).
                If i1 <= 0 Then i1 = i1 + N

                i2 = j + 1

                If i2 > N Then i2 = i2 - N

                j1 = Ixy(i1)
                j2 = Ixy(j)
                j3 = Ixy(i2)

                Call Delaunay(N, Ixy, xy, j1, j2, j3, idel, SoloTriangulo)

                If idel = 1 Or idel = 2 Then
                    k1 = Ixy(i1)
                    k2 = Ixy(j)
                    k3 = Ixy(i2)
                    '   now make triangular element and save in array ixy3
                    ixy3(1, Ncol) = Ixy(i1)
                    ixy3(2, Ncol) = Ixy(j)
                    ixy3(3, Ncol) = Ixy(i2)

                    For i4 = j To N - 1
                        Ixy(i4) = Ixy(i4 + 1)
                    Next

                    Ixy(N) = 0
                    N = N - 1
                    Exit Sub
                End If

            Next 'for j = 1 To N 
        End If

    End Sub

End Module
