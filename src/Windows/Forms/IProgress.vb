Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' A form or control that shows the progress of a lengthy operation step by step.
    ''' </summary>
    Public Interface IProgress
        Sub PerformStep(ByVal [step] As Object)
    End Interface

End Namespace
