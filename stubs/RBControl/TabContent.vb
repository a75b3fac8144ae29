' Stand-in for the RBControl framework's tab base classes: the members the TelsaNix tabs override and call.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

''' <summary>
''' Keeps only what the tabs call or override. A shortcut key in keysAndTooltips presses its button
''' by raising Click, Escape refreshes through TabReloaded, and the search lists every article in a
''' plain window. findKeyType reads RibbonButtonType late-bound, so either button class works.
''' </summary>
Public MustInherit Class L0BasicTabContent
    Inherits UserControl

    ''' <summary>The shortcut keys, each with the ribbon button it presses. The host fills it.</summary>
    Public Shared keysAndTooltips As New Dictionary(Of Key, Button)

    Public Property baseObject As BaseClassData

    Public MustOverride ReadOnly Property RootNameSpace As String

    ''' <summary>The RibbonButtonType of the key's button, None (0) when the key has none.</summary>
    Public Function findKeyType(e As KeyEventArgs) As Integer
        If Not keysAndTooltips.ContainsKey(e.Key) Then Return 0
        Dim button As Object = keysAndTooltips(e.Key)
        Return CInt(button.RibbonButtonType)
    End Function

    Public Overridable Sub GlobalKeyPress(sender As Object, e As KeyEventArgs)
        If keysAndTooltips.ContainsKey(e.Key) Then
            pressButton(keysAndTooltips(e.Key))
            e.Handled = True
        ElseIf e.Key = Key.Escape Then
            refreshContent()
            e.Handled = True
        End If
    End Sub

    Protected Overridable Sub refreshContent()
        TabReloaded()
    End Sub

    Public Overridable Sub TabReloaded()
    End Sub

    Public Overridable Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
    End Sub

    Public Sub pressButton(button As Button)
        button.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent, button))
    End Sub

    Protected Sub prevTextInputInteger(sender As Object, e As TextCompositionEventArgs)
        e.Handled = Not e.Text.All(AddressOf Char.IsDigit)
    End Sub

    ''' <summary>The framework's search: here a plain window listing the articles.</summary>
    Protected Sub OpenToolbarSearch(sender As Object, e As RoutedEventArgs)
        Dim articles = ObjectCreationManager.getObjectList(GetType(Article), RootNameSpace, False, False, False).Cast(Of Article)()
        Dim list As New ListBox With {.ItemsSource = articles.Select(Function(a) a.ID & "    " & a.articleNo & "    " & a.description).ToList()}
        Call New Window With {.Title = "Artikel", .Content = list, .Width = 400, .Height = 300}.Show()
    End Sub
End Class

Public MustInherit Class L1OverViewTabContent
    Inherits L0BasicTabContent

    Public MustOverride ReadOnly Property overViewType As Type
    Public MustOverride ReadOnly Property gridForOverviewEditMode As List(Of Grid)
    Public MustOverride Sub ActualizeFilter()
    Public MustOverride ReadOnly Property buttonOverviewEdit As Button
    Public MustOverride ReadOnly Property buttonOverviewCancel As Button
    Public MustOverride ReadOnly Property buttonOverviewSave As Button
    Public MustOverride ReadOnly Property overViewEditModeFirstFocus As UIElement
End Class
