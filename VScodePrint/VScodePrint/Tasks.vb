' Observable list of TaskItem entries that notifies bindings on additions and removals.
Option Explicit On
Option Strict On
Imports System.Collections.ObjectModel
Imports App

Namespace VScodePrint

    Friend Class Tasks
        Inherits ObservableCollection(Of TaskItem)

    End Class


End Namespace
