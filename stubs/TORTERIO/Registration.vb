' Replacement of the maker's TORTERIO library: its registration (licence) check and its message types.
Namespace TORTERIO.RegUpdate.Registration

    Public Class Registration
        ''' <summary>
        ''' The maker's registration check cannot be had here: it always refuses.
        ''' </summary>
        Public Shared Function TORTERIO_isregistered(product As String, productId As String, version As String, buildDate As String, option1 As Boolean, option2 As Boolean, option3 As String, option4 As Boolean) As Boolean
            Return False
        End Function
    End Class

End Namespace

Namespace TORTERIO.TORTERIOTools.TORTERIOMessaging

    ''' <summary>
    ''' Which messages a helper shows.
    ''' </summary>
    Public Enum MsgTypes
        All
    End Enum

End Namespace
