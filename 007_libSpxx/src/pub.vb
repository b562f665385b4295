Namespace pub
    ''' <summary>
    ''' bizSpxx.pub imports libSpxx.pub; the namespace holds only this marker type.
    ''' </summary>
    Public NotInheritable Class clsTSpxxPub
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace PubConstant
    ''' <summary>
    ''' bizSpxx.pub imports libSpxx.PubConstant; the namespace holds only this marker type.
    ''' </summary>
    Public NotInheritable Class clsTSpxxPubConstant
        Private Sub New()
        End Sub
    End Class
End Namespace
