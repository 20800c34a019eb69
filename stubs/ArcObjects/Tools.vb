' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H6 tool hosting.
' Declares only what the project's code calls, written from its callers.

Namespace SystemUI

    Public Interface ICommand
    End Interface

    Public Interface ITool
    End Interface

    Public Enum esriCommandStyles
        None
    End Enum

End Namespace

Namespace Display

    Public Interface INewEnvelopeFeedback
    End Interface

    Public Interface INewLineFeedback
    End Interface

    Public Interface INewPolygonFeedback
    End Interface

    Public Interface IRubberband
    End Interface

    Public Class NewEnvelopeFeedback
    End Class

    Public Class NewLineFeedback
    End Class

    Public Class NewPolygonFeedback
    End Class

End Namespace

Namespace esriSystem

    Public Interface IMouseCursor
    End Interface

    Public Class MouseCursor
    End Class

End Namespace
