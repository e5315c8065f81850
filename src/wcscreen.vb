Partial Public Class wc
    ''' <summary>
    ''' Lays the widget and then its children out on screen. A top-level widget takes clip, the
    ''' area the program gives it, and its saved size sets the scale; a child sits at relR scaled
    ''' by its parent, and one without a size covers its parent. aspect keeps one scale on both
    ''' axes.
    ''' </summary>
    Public Overridable Sub _ToScreen(ByVal clip As Rectangle, ByVal regen As Boolean)
        Dim oldsz As Size = scrR.Size
        If parent Is Nothing Then
            scrScale = If(relR.IsEmpty, New PointF(1, 1), New PointF(CSng(clip.Width / relR.Width), CSng(clip.Height / relR.Height)))
        Else
            scrScale = New PointF(parent.scrScale.X * relScale.X, parent.scrScale.Y * relScale.Y)
        End If
        If aspect Then scrScale = New PointF(Math.Min(scrScale.X, scrScale.Y), Math.Min(scrScale.X, scrScale.Y))
        If relR.IsEmpty Then
            scrR = If(parent Is Nothing, clip, parent.scrR)
        Else
            Dim org As Point = If(parent Is Nothing, clip.Location, rel2scr(relR.Location, parent.scrR.Location, parent.scrScale))
            scrR = New Rectangle(org, New Size(CInt(relR.Width * scrScale.X), CInt(relR.Height * scrScale.Y)))
        End If
        If fontr IsNot Nothing Then fontP = scalefont(fontr, Math.Min(scrScale.X, scrScale.Y))
        dopoints()
        If regen Or scrR.Size <> oldsz Then dopics()
        _updateRect(clip, False)
        If gChild IsNot Nothing Then
            For Each c As wc In gChild
                c._ToScreen(clip, regen)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the background from bgndfn at the screen size, and the parts from partsfn at the
    ''' sizes getSizes gives. Nothing is drawn while the widget has no screen area.
    ''' </summary>
    Public Sub dopics()
        Dim r As Boolean
        If scrR.Width <= 0 Or scrR.Height <= 0 Then Return
        If bgndfn > "" Then
            doscaledimg(getimg(bgndfn, r), r, -1, scrR.Size)
        Else
            bgnd = Nothing
        End If
        Dim sz() As Size = getSizes()
        If sz Is Nothing Then Return
        For i As Integer = 0 To nparts - 1
            doscaledimg(getimg(partsfn(i), r), r, i, sz(i))
        Next
    End Sub
End Class
