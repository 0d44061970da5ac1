Imports System.Runtime.CompilerServices
Imports Caliburn.Micro

''' <summary>
''' The one-argument Publish of the Caliburn.Micro version this code was written for: it published on the UI thread.
''' </summary>
Public Module EventAggregatorExtensions
    <Extension()>
    Public Sub Publish(ByVal aggregator As IEventAggregator, ByVal message As Object)
        aggregator.PublishOnUIThread(message)
    End Sub
End Module
