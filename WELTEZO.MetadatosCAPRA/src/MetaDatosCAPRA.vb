Imports System.IO

''' <summary>
''' Metadatos de un archivo de amenaza: los límites geográficos (grados) de sus mallas.
''' </summary>
Public Class MetaDatosCAPRA
    ' Vacíos: West y South en +infinito, East y North en -infinito, de modo que Math.Min y Math.Max
    ' con la primera malla agregada toman los límites de ésta.
    Public WestBound As Double = Double.PositiveInfinity
    Public EastBound As Double = Double.NegativeInfinity
    Public NorthBound As Double = Double.NegativeInfinity
    Public SouthBound As Double = Double.PositiveInfinity

    Public Sub IgualaCon(ByVal otro As MetaDatosCAPRA)
        WestBound = otro.WestBound
        EastBound = otro.EastBound
        NorthBound = otro.NorthBound
        SouthBound = otro.SouthBound
    End Sub

    ''' <summary>
    ''' Escribe siempre 32 bytes (West, East, North, South como Double), así que puede reescribirse
    ''' en su lugar dentro de un archivo ya escrito.
    ''' </summary>
    Public Sub escribirBinario(ByVal bw As BinaryWriter)
        bw.Write(WestBound)
        bw.Write(EastBound)
        bw.Write(NorthBound)
        bw.Write(SouthBound)
    End Sub

    Public Sub leerBinario(ByVal br As BinaryReader)
        WestBound = br.ReadDouble
        EastBound = br.ReadDouble
        NorthBound = br.ReadDouble
        SouthBound = br.ReadDouble
    End Sub

    ''' <summary>
    ''' Muestra los límites en un diálogo; con allowEdit pueden cambiarse y OK los guarda.
    ''' </summary>
    Public Sub Display(Optional ByVal allowEdit As Boolean = False)
        Dim nombres() As String = {"West", "East", "North", "South"}
        Dim valores() As Double = {WestBound, EastBound, NorthBound, SouthBound}
        Dim cajas(3) As TextBox
        Dim frm As New Form With {.Text = "Metadata", .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen,
            .ClientSize = New Size(230, 170)}
        For i = 0 To 3
            frm.Controls.Add(New Label With {.Text = nombres(i) & " bound", .Location = New Point(10, 13 + 28 * i), .AutoSize = True})
            cajas(i) = New TextBox With {.Text = valores(i).ToString("R"), .ReadOnly = Not allowEdit, .Location = New Point(100, 10 + 28 * i), .Width = 120}
            frm.Controls.Add(cajas(i))
        Next
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(60, 132), .Width = 75}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(145, 132), .Width = 75, .Visible = allowEdit}
        frm.Controls.Add(ok)
        frm.Controls.Add(cancel)
        frm.AcceptButton = ok
        frm.CancelButton = If(allowEdit, cancel, ok)
        If frm.ShowDialog() = DialogResult.OK And allowEdit Then
            WestBound = CDbl(cajas(0).Text)
            EastBound = CDbl(cajas(1).Text)
            NorthBound = CDbl(cajas(2).Text)
            SouthBound = CDbl(cajas(3).Text)
        End If
        frm.Dispose()
    End Sub
End Class
