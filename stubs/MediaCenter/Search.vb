' Stand-in for the helpers QuareTor's Windows 7 part imports from MediaCenter.Store.SqlLite: the
' Windows Search registration of Media Center's guide and the indexer notice, both kept in the
' stand-in store (see Store.vb).
Imports Microsoft.MediaCenter.Store

Namespace MediaCenter.Store.SqlLite

    Public Class WDSHelper
        Implements IDisposable

        Public Function RegisteredWithWindowsSearch() As Boolean
            Return ObjectStore.DefaultSingleton.Root.@searchRegistered = "true"
        End Function

        ''' <summary>
        ''' Records when the indexer was last told that guide items changed.
        ''' </summary>
        Public Sub NotifyIndexerItemsChanged()
            Dim store As ObjectStore = ObjectStore.DefaultSingleton
            store.Root.@indexerNotified = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
            store.Save()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Runs one of Media Center's maintenance tasks by name.
    ''' </summary>
    Public Class MCTasks
        Public Shared Sub Run(ByVal task As String, ByVal arguments As String, ByVal wait As Boolean)
            Dim store As ObjectStore = ObjectStore.DefaultSingleton
            Select Case task
                Case "RegisterSearch"
                    store.Root.@searchRegistered = "true"
                    store.Save()
                Case Else
                    Throw New ArgumentException("unknown Media Center task: " & task)
            End Select
        End Sub
    End Class

End Namespace
