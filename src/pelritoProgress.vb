''' <summary>
''' The cloud progress control: the full image covers the share iVal / iMax of its area from the
''' bottom up, the empty image the rest.
''' </summary>
Public Class pelritoProgress
    Inherits UserControl

    Dim _imgEmpty As Image
    Dim _imgFull As Image
    Dim _iMax As Integer = 1
    Dim _iVal As Integer = 0

    Public Sub SetImages(ByVal sEmpty As String, ByVal sFull As String)
        _imgEmpty = Image.FromFile(sEmpty)
        _imgFull = Image.FromFile(sFull)
        Invalidate()
    End Sub

    Public Sub SetMax(ByVal iMax As Integer)
        _iMax = iMax
        SetVal(_iVal)
    End Sub

    ''' <summary>
    ''' The value is held within 0 to the maximum: the summary stage passes 999 and more.
    ''' </summary>
    Public Sub SetVal(ByVal iVal As Integer)
        _iVal = Math.Max(0, Math.Min(iVal, _iMax))
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _imgEmpty Is Nothing Then Exit Sub
        Dim iFull As Integer = Height * _iVal \ _iMax
        e.Graphics.DrawImage(_imgEmpty, ClientRectangle)
        e.Graphics.SetClip(New Rectangle(0, Height - iFull, Width, iFull))
        e.Graphics.DrawImage(_imgFull, ClientRectangle)
    End Sub
End Class
