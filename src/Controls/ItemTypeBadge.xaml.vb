Imports Phantom_Sprint.Models.Enums
Imports System.Windows

Namespace Controls
Partial Public Class ItemTypeBadge
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' ItemType reads as UserStory until it is set or bound to another value.
    ''' </summary>
    Public Shared ReadOnly ItemTypeProperty As DependencyProperty =
        DependencyProperty.Register("ItemType", GetType(BacklogItemType), GetType(ItemTypeBadge),
                                    New PropertyMetadata(BacklogItemType.UserStory))

    ''' <summary>
    ''' InitializeComponent builds the badge's visual tree from its XAML, so it must run before any
    ''' of the markup's elements exist.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' XAML bindings and styles write ItemTypeProperty directly, so logic added to this wrapper
    ''' would not run for them.
    ''' </summary>
    Public Property ItemType As BacklogItemType
        Get
            ' GetValue returns Object, so the stored enum is cast back.
            Return CType(GetValue(ItemTypeProperty), BacklogItemType)
        End Get
        Set(value As BacklogItemType)
            SetValue(ItemTypeProperty, value)
        End Set
    End Property
End Class
End Namespace
