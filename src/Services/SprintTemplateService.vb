' Builds default configuration for a new project, chosen by a MethodologyTemplate value: board
' columns, feature flags with a sprint naming pattern, and Definition of Done and Definition of
' Ready checklists. The class keeps no state, and its four methods do not call each other, so they
' can be used in any order. Every call creates new collections and objects, so a caller can edit
' what it gets back without changing the result of later calls. Any template value without its own
' case falls through to a plainer fallback.
Imports System.Collections.ObjectModel
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace Services
''' <summary>
''' Provides methodology-specific defaults for board columns, settings, and policies.
''' </summary>
Public Class SprintTemplateService

    ''' <summary>
    ''' Gets the default board columns for a given methodology.
    ''' </summary>
    Public Function GetDefaultBoardColumns(methodology As MethodologyTemplate) As ObservableCollection(Of BoardColumn)
        ' Each branch gives SortOrder values that start at 0 and rise by one in list order. Any
        ' template value other than the four named here returns the three-column fallback.
        Select Case methodology
            Case MethodologyTemplate.Scrum
                Return New ObservableCollection(Of BoardColumn) From {
                    New BoardColumn With {.Name = "To Do", .MappedStatus = SprintItemStatus.ToDo, .SortOrder = 0},
                    New BoardColumn With {.Name = "In Progress", .MappedStatus = SprintItemStatus.InProgress, .SortOrder = 1},
                    New BoardColumn With {.Name = "In Review", .MappedStatus = SprintItemStatus.InReview, .SortOrder = 2},
                    New BoardColumn With {.Name = "Done", .MappedStatus = SprintItemStatus.Done, .SortOrder = 3}
                }

            ' Only Ready (5), In Progress (3) and Testing (2) get an explicit WipLimit. Backlog
            ' and Done keep whatever WipLimit BoardColumn has by default.
            Case MethodologyTemplate.Kanban
                Return New ObservableCollection(Of BoardColumn) From {
                    New BoardColumn With {.Name = "Backlog", .MappedStatus = SprintItemStatus.Backlog, .SortOrder = 0},
                    New BoardColumn With {.Name = "Ready", .MappedStatus = SprintItemStatus.Ready, .SortOrder = 1, .WipLimit = 5},
                    New BoardColumn With {.Name = "In Progress", .MappedStatus = SprintItemStatus.InProgress, .SortOrder = 2, .WipLimit = 3},
                    New BoardColumn With {.Name = "Testing", .MappedStatus = SprintItemStatus.Testing, .SortOrder = 3, .WipLimit = 2},
                    New BoardColumn With {.Name = "Done", .MappedStatus = SprintItemStatus.Done, .SortOrder = 4}
                }

            ' The column names differ from the statuses behind them. Pairing maps to InProgress
            ' and Integration maps to InReview, so code that works with statuses sees these as
            ' ordinary in-progress and in-review columns.
            Case MethodologyTemplate.ExtremeProgramming
                Return New ObservableCollection(Of BoardColumn) From {
                    New BoardColumn With {.Name = "To Do", .MappedStatus = SprintItemStatus.ToDo, .SortOrder = 0},
                    New BoardColumn With {.Name = "Pairing", .MappedStatus = SprintItemStatus.InProgress, .SortOrder = 1},
                    New BoardColumn With {.Name = "Testing", .MappedStatus = SprintItemStatus.Testing, .SortOrder = 2},
                    New BoardColumn With {.Name = "Integration", .MappedStatus = SprintItemStatus.InReview, .SortOrder = 3},
                    New BoardColumn With {.Name = "Done", .MappedStatus = SprintItemStatus.Done, .SortOrder = 4}
                }

            ' This is the same five-status layout as Kanban under different names, but its WIP
            ' limits are Analysis 3, Development 3 and Validation 2.
            Case MethodologyTemplate.Lean
                Return New ObservableCollection(Of BoardColumn) From {
                    New BoardColumn With {.Name = "Ideas", .MappedStatus = SprintItemStatus.Backlog, .SortOrder = 0},
                    New BoardColumn With {.Name = "Analysis", .MappedStatus = SprintItemStatus.Ready, .SortOrder = 1, .WipLimit = 3},
                    New BoardColumn With {.Name = "Development", .MappedStatus = SprintItemStatus.InProgress, .SortOrder = 2, .WipLimit = 3},
                    New BoardColumn With {.Name = "Validation", .MappedStatus = SprintItemStatus.InReview, .SortOrder = 3, .WipLimit = 2},
                    New BoardColumn With {.Name = "Done", .MappedStatus = SprintItemStatus.Done, .SortOrder = 4}
                }

            ' This fallback has no review or testing stage, so SortOrder only goes up to 2.
            Case Else
                Return New ObservableCollection(Of BoardColumn) From {
                    New BoardColumn With {.Name = "To Do", .MappedStatus = SprintItemStatus.ToDo, .SortOrder = 0},
                    New BoardColumn With {.Name = "In Progress", .MappedStatus = SprintItemStatus.InProgress, .SortOrder = 1},
                    New BoardColumn With {.Name = "Done", .MappedStatus = SprintItemStatus.Done, .SortOrder = 2}
                }
        End Select
    End Function

    ''' <summary>
    ''' Gets the default project settings for a given methodology.
    ''' </summary>
    Public Function GetDefaultSettings(methodology As MethodologyTemplate) As SprintProjectSettings
        ' Each case overwrites only the properties it lists. Anything not listed keeps its
        ' SprintProjectSettings constructor value.
        Dim settings = New SprintProjectSettings()

        Select Case methodology
            Case MethodologyTemplate.Scrum
                settings.EnableStandUpTracking = True
                settings.EnableImpedimentTracking = True
                settings.EnablePairProgramming = False
                settings.AutoRolloverIncomplete = True
                settings.ShowVelocityOnDashboard = True
                ' The pattern is stored as literal text, with the {n} token left unresolved here.
                settings.SprintNamingPattern = "Sprint {n}"

            Case MethodologyTemplate.Kanban
                settings.EnableStandUpTracking = False
                settings.EnableImpedimentTracking = True
                settings.EnablePairProgramming = False
                settings.AutoRolloverIncomplete = False
                settings.ShowVelocityOnDashboard = False
                ' Kanban and ExtremeProgramming share the Iteration naming pattern, but Kanban
                ' turns off stand-ups, auto-rollover and the velocity display.
                settings.SprintNamingPattern = "Iteration {n}"

            Case MethodologyTemplate.ExtremeProgramming
                settings.EnableStandUpTracking = True
                settings.EnableImpedimentTracking = True
                settings.EnablePairProgramming = True
                settings.AutoRolloverIncomplete = True
                settings.ShowVelocityOnDashboard = True
                settings.SprintNamingPattern = "Iteration {n}"

            Case MethodologyTemplate.Lean
                settings.EnableStandUpTracking = False
                settings.EnableImpedimentTracking = True
                settings.EnablePairProgramming = False
                settings.AutoRolloverIncomplete = False
                settings.ShowVelocityOnDashboard = False
                settings.SprintNamingPattern = "Cycle {n}"

            ' Only two flags are set in this case. Pair programming, rollover, the velocity
            ' display and SprintNamingPattern keep their constructor defaults.
            Case Else
                settings.EnableStandUpTracking = True
                settings.EnableImpedimentTracking = True
        End Select

        Return settings
    End Function

    ''' <summary>
    ''' Gets the default Definition of Done for a given methodology.
    ''' </summary>
    Public Function GetDefaultDefinitionOfDone(methodology As MethodologyTemplate) As List(Of String)
        ' Scrum and ExtremeProgramming share the five-item list. Every other template, including
        ' Kanban and Lean, gets the shorter three-item list.
        Select Case methodology
            Case MethodologyTemplate.Scrum, MethodologyTemplate.ExtremeProgramming
                Return New List(Of String) From {
                    "Code reviewed and approved",
                    "Unit tests written and passing",
                    "Acceptance criteria met",
                    "Documentation updated",
                    "No known defects"
                }
            Case Else
                Return New List(Of String) From {
                    "Acceptance criteria met",
                    "Code reviewed",
                    "Tests passing"
                }
        End Select
    End Function

    ''' <summary>
    ''' Gets the default Definition of Ready for a given methodology.
    ''' </summary>
    Public Function GetDefaultDefinitionOfReady(methodology As MethodologyTemplate) As List(Of String)
        ' The methodology argument is never read, so every template gets the same four items, in a
        ' new list on each call.
        Return New List(Of String) From {
            "Acceptance criteria defined",
            "Story points estimated",
            "Dependencies identified",
            "No blocking impediments"
        }
    End Function
End Class
End Namespace
