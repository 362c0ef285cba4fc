' Declares the import contract from a Phantom_Planner project into sprint models. It loads a
' planner file, then maps its tasks, people and phases to backlog items, team members and epics.
' It also checks source Guids against existing items and members, returning Guid lists.
Imports Phantom_Planner.Models
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface IImportService
        Function LoadPhantomFile(filePath As String) As Phantom_Planner.Models.Project
        Function MapTasksToBacklogItems(tasks As IEnumerable(Of TaskItem), phases As IEnumerable(Of Phase)) As List(Of BacklogItem)
        Function MapPeopleToTeamMembers(people As IEnumerable(Of Person)) As List(Of TeamMember)
        Function MapPhasesToEpics(phases As IEnumerable(Of Phase)) As List(Of Epic)
        Function DetectDuplicateItems(sourceIds As IEnumerable(Of Guid), existingItems As IEnumerable(Of BacklogItem)) As List(Of Guid)
        Function DetectDuplicateMembers(sourceIds As IEnumerable(Of Guid), existingMembers As IEnumerable(Of TeamMember)) As List(Of Guid)
    End Interface

End Namespace
