''' <summary>
''' Popup of a component this program does not hold; none is ever open, so it never takes a backdrop
''' click.
''' </summary>
Friend NotInheritable Class FormAttributes
    Friend Shared Function ConsumeBackdropMouseDown() As Boolean
        Return False
    End Function
End Class
