' Holds one day's point figures for a burndown chart: remaining, completed and added points, plus
' an ideal remaining value. Every setter goes through the inherited SetProperty. Unlike the other
' models, it has no Id and no constructor, so all fields start at their type defaults.
Imports Phantom_Planner.Helpers

Namespace Models
    Public Class BurndownEntry
        Inherits ObservableObject

        Private _date As Date
        Private _remainingPoints As Integer
        Private _completedPoints As Integer
        Private _addedPoints As Integer
        Private _idealRemaining As Double

        ''' <summary>
        ''' The brackets are needed because Date is a Visual Basic keyword. Without them the
        ''' property could not be named Date.
        ''' </summary>
        Public Property [Date] As Date
            Get
                Return _date
            End Get
            Set(value As Date)
                SetProperty(_date, value)
            End Set
        End Property

        Public Property RemainingPoints As Integer
            Get
                Return _remainingPoints
            End Get
            Set(value As Integer)
                SetProperty(_remainingPoints, value)
            End Set
        End Property

        Public Property CompletedPoints As Integer
            Get
                Return _completedPoints
            End Get
            Set(value As Integer)
                SetProperty(_completedPoints, value)
            End Set
        End Property

        Public Property AddedPoints As Integer
            Get
                Return _addedPoints
            End Get
            Set(value As Integer)
                SetProperty(_addedPoints, value)
            End Set
        End Property

        ''' <summary>
        ''' IdealRemaining is a Double while the actual counts are Integers, so the ideal line can
        ''' hold fractional values such as 17.5.
        ''' </summary>
        Public Property IdealRemaining As Double
            Get
                Return _idealRemaining
            End Get
            Set(value As Double)
                SetProperty(_idealRemaining, value)
            End Set
        End Property

    End Class
End Namespace
