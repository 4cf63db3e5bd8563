' Extension helpers that build a three-column summary grid one auto-sized row at a time. Section
' headers span all three columns from column 0, and label/value pairs sit in columns 1 and 2,
' which leaves column 0 empty as an indent. The grid's columns are not created here.
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows

Module SetupExtensions

    <Runtime.CompilerServices.Extension>
    Friend Sub Add(ByVal grid As Grid, ByVal header As String)

        'add a separator

        Dim panel As New DockPanel()
        Dim text As New TextBlock(New Bold(New Run(header))) With {
            .Margin = New Thickness(0, 0, 4, 0)
        }
        Dim border As New Border() With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(0, 0, 0, 1),
            .Height = 1
        }
        panel.Children.Add(text)
        panel.Children.Add(border)
        ' The text is docked left, and the border, as the last child, fills the remaining width,
        ' drawing a one-pixel line after the header.
        DockPanel.SetDock(text, Dock.Left)

        AddRow(grid)
        Add(grid, panel, 0, 3)

    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub Add(ByVal grid As Grid, ByVal label As String, ByVal value As String)

        Dim lbl As New TextBlock(New Bold(New Run($"{label}:"))) With {
            .Margin = New Thickness(4, 0, 4, 2),
            .TextAlignment = TextAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Center
        }
        Dim txt As New TextBlock(New Run(value)) With {
            .Margin = New Thickness(4, 0, 4, 2),
            .TextAlignment = TextAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Center
        }

        AddRow(grid)
        Add(grid, lbl, 1)
        Add(grid, txt, 2)

    End Sub

    Private Sub Add(ByVal grid As Grid,
                    ByVal element As UIElement,
                    ByVal colIndex As Integer,
                    Optional ByVal colSpan As Integer? = Nothing)

        grid.Children.Add(element)
        ' Uses the last row, so AddRow must run before each element is placed; both public
        ' overloads keep that order.
        Grid.SetRow(element, grid.RowDefinitions.Count - 1)  'zero index
        Grid.SetColumn(element, colIndex)
        If colSpan.HasValue Then
            Grid.SetColumnSpan(element, colSpan.Value)
        End If

    End Sub

    Private Sub AddRow(ByVal grid As Grid)

        ' Auto height lets each row size to its text.
        grid.RowDefinitions.Add(New RowDefinition With {
            .Height = GridLength.Auto
        })

    End Sub

End Module
