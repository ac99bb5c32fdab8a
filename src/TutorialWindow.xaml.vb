' Shows a four-page picture tutorial whose images are loaded from application resources. Previous
' and Next buttons step through the pages, and a check box stores whether the tutorial should be
' skipped at startup. The constructor loads every image and then calls ShowImage(1). Both buttons
' go through ShowImage, which keeps _imageIndex, the displayed image and the button states in
' step.
Option Strict On
Option Explicit On

Imports System.Windows.Markup
Imports System.Windows.Media.Imaging

Public Class TutorialWindow
    ''' <summary>
    ''' 1-based page number; ShowImage subtracts one to index _images.
    ''' </summary>
    Private _imageIndex As Integer = 1
    Private Const IMAGE_COUNT As Integer = 4
    ''' <summary>
    ''' Four slots, indexed 0 to 3. A slot whose resource fails to load stays Nothing, and that page
    ''' shows no image.
    ''' </summary>
    Private ReadOnly _images(IMAGE_COUNT - 1) As BitmapImage

    Public Sub New()
        InitializeComponent()

        ' Titolo e label statiche
        Me.Title = Strings.GetString("TutorialTitle")
        btnPrevious.Content = Strings.GetString("TutorialPrevious")
        chkDontShowTutorial.Content = Strings.GetString("TutorialDontShow")

        ' Caricamento immagini nell'ordine corretto: 1, 2, 3, 4
        For i = 1 To IMAGE_COUNT
            Try
                ' Resources are named 1.png to 4.png, so page i fills slot i - 1.
                Dim uri As New Uri($"pack://application:,,,/tutorial/{i}.png")
                _images(i - 1) = New BitmapImage(uri)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "TutorialWindow") & ex.ToString())
            End Try
        Next

        chkDontShowTutorial.IsChecked = AppSettings.Default.DontShowTutorial
        ShowImage(1)
    End Sub

    Private Sub ShowImage(index As Integer)
        _imageIndex = index
        TutorialImage.Source = _images(index - 1)
        btnPrevious.IsEnabled = (index > 1)
        ' On the last page Next becomes the start button, and btnNext_Click then closes the window
        ' instead of advancing.
        If index = IMAGE_COUNT Then
            btnNext.Content = Strings.GetString("TutorialStartUsing")
        Else
            btnNext.Content = Strings.GetString("TutorialNext")
        End If
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As Windows.RoutedEventArgs)
        If _imageIndex > 1 Then ShowImage(_imageIndex - 1)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As Windows.RoutedEventArgs)
        If _imageIndex < IMAGE_COUNT Then
            ShowImage(_imageIndex + 1)
        Else
            Close()
        End If
    End Sub

    Private Sub chkDontShowTutorial_Click(sender As Object, e As Windows.RoutedEventArgs)
        Try
            ' IsChecked is a nullable Boolean, so .Value requires a definite checked state. The
            ' setting is saved on every click.
            AppSettings.Default.DontShowTutorial = chkDontShowTutorial.IsChecked.Value
            AppSettings.Default.Save()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "chkDontShowTutorial_Click") & ex.ToString())
        End Try
    End Sub
End Class
