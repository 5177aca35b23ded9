Imports WELTEZO.FileTypes
Imports Crisis.Geometry
Imports Crisis.Graph2

''' <summary>
''' The main window: the input of the computation, the button that runs it and the map of the mean
''' wind. The fields start on the sample that ships in the Ejemplo folder beside the program.
''' </summary>
Public Class frmJalleBex
    Inherits Form

    ''' <summary>
    ''' Campo creates each of these boxes in the constructor, and the order of the calls fixes the
    ''' row each one takes on the form.
    ''' </summary>
    Friend txtHuracanes, txtTopo, txtCosta, txtSalida, txtDelta, txtNumSim, txtSigma, txtZona, txtCOV As TextBox
    Friend chkNOsim As New CheckBox
    Friend WithEvents btnCalcular As New Button
    Friend WithEvents picMapa As New PictureBox
    ''' <summary>
    ''' Stays Nothing until a calculation reaches the drawing step; picMapa_Paint draws only once it
    ''' is set.
    ''' </summary>
    Friend Grafica As GraficaWELTEZO
    Friend lblEstado As New Label
    ''' <summary>
    ''' Row counter for the layout: Campo and the check box each take one 48-pixel row, so txtCOV in
    ''' row 9 has its label at y = 10 + 9 × 48 = 442.
    ''' </summary>
    Private Renglon As Integer

    Public Sub New()
        Dim Ejemplo As String = IO.Path.Combine(Application.StartupPath, "Ejemplo")
        Text = "JalleBex - Amenaza por huracán"
        ClientSize = New Size(980, 600)
        txtHuracanes = Campo("Base de huracanes (.Enc/.Med)", IO.Path.Combine(Ejemplo, "Huracanes"))
        txtTopo = Campo("Topografía (BIL)", IO.Path.Combine(Ejemplo, "Topografia"))
        txtCosta = Campo("Costa (polígono)", IO.Path.Combine(Ejemplo, "Costa.pol"))
        txtSalida = Campo("Carpeta de resultados", IO.Path.Combine(Ejemplo, "Resultados"))
        txtDelta = Campo("Separación de la malla (grados)", "0.25")
        txtNumSim = Campo("Número de simulaciones", "5")
        txtSigma = Campo("Sigma de la perturbación (grados)", "0.1")
        txtZona = Campo("Zona de lluvia", "0")
        ' The check box is not made by Campo, so it takes row 8 here and advances Renglon itself.
        chkNOsim.SetBounds(10, 12 + Renglon * 48, 360, 20)
        chkNOsim.Text = "Desviación a partir del coeficiente de variación"
        Renglon += 1
        txtCOV = Campo("Coeficiente de variación", "0.3")
        ' After txtCOV Renglon is 10, so the button sits at y = 12 + 480 = 492 with the status
        ' label beside it.
        btnCalcular.SetBounds(10, 12 + Renglon * 48, 120, 28)
        btnCalcular.Text = "Calcular"
        lblEstado.SetBounds(140, 16 + Renglon * 48, 230, 40)
        picMapa.SetBounds(380, 10, 590, 580)
        picMapa.BorderStyle = BorderStyle.FixedSingle
        Controls.AddRange(New Control() {chkNOsim, btnCalcular, lblEstado, picMapa})
    End Sub

    Private Function Campo(ByVal Etiqueta As String, ByVal Valor As String) As TextBox
        Dim Letrero As New Label, Texto As New TextBox
        Letrero.SetBounds(10, 10 + Renglon * 48, 360, 16)
        Letrero.Text = Etiqueta
        Texto.SetBounds(10, 27 + Renglon * 48, 360, 20)
        Texto.Text = Valor
        Controls.AddRange(New Control() {Letrero, Texto})
        Renglon += 1
        Return Texto
    End Function

    Private Sub btnCalcular_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCalcular.Click
        lblEstado.Text = "Calculando..."
        ' Refresh paints the label now, because the computation below runs on the UI thread and
        ' nothing repaints until it returns.
        lblEstado.Refresh()
        Try
            ' Val takes the leading number of each box and gives 0 when the text starts with none.
            Dim Mallas As List(Of ModGRN) = Calcula(txtHuracanes.Text, txtTopo.Text, txtCosta.Text, txtSalida.Text, Val(txtDelta.Text), Val(txtNumSim.Text), Val(txtSigma.Text), Val(txtZona.Text), chkNOsim, Val(txtCOV.Text))
            ' Starting from the null box and joining every grid's box makes the map frame all
            ' hurricanes together.
            Dim Caja As BoundingBox = BoundingBox.Null
            For Each Malla As ModGRN In Mallas
                Caja.JoinWith(Malla.ToBoundingBox)
            Next
            Grafica = New GraficaWELTEZO(Caja.AjustaZoom(picMapa.Width, picMapa.Height), picMapa.Width, picMapa.Height, Color.White, Font)
            ' On a white background, later hurricanes are blended over the earlier ones and the coast
            ' is drawn on top.
            Grafica.BM = New Bitmap(picMapa.Width, picMapa.Height)
            Grafica.ClearBM()
            For Each Malla As ModGRN In Mallas
                Grafica.DibujaGRN(Malla, ColorStructure.DefaultStructure, If(Malla Is Mallas(0), 0, 128))
            Next
            ' Only the first polygon of the coast file is drawn; its vertices run from 1 to Nver,
            ' so index 0 of X and Y stays unused.
            Dim Costa As Poligono = Poligono.LeeVariosPoligonos2D(txtCosta.Text)(1)
            Dim X(Costa.Nver), Y(Costa.Nver) As Double
            For K As Integer = 1 To Costa.Nver
                X(K) = Costa(K).x : Y(K) = Costa(K).y
            Next
            Grafica.DibujaPolilinea(X, Y, Costa.Nver, Color.Black, 2)
            picMapa.Invalidate()
            lblEstado.Text = "Terminado: resultados en " & txtSalida.Text
        Catch ex As Exception
            ' Any failure in reading, computing or drawing ends here, and its message replaces the
            ' status text.
            lblEstado.Text = ex.Message
        End Try
    End Sub

    ' DibujaAPictureBox draws on the control's surface, which each repaint clears, so the map is drawn
    ' again once the box has painted itself.
    Private Sub picMapa_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picMapa.Paint
        ' The delegate reads Grafica when it runs, after the paint in progress has finished.
        If Grafica IsNot Nothing Then BeginInvoke(New Action(Sub() Grafica.DibujaAPictureBox(picMapa)))
    End Sub
End Class
