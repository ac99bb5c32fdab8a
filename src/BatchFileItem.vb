' Holds one file's name, paths, icon, error text and status image for display. Only StatusImage
' raises PropertyChanged, so a bound view refreshes just that property when it changes later.
Imports System.Windows.Media

Public Class BatchFileItem
	Implements ComponentModel.INotifyPropertyChanged

	Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
	Private _statusImage As ImageSource
	Public Property StatusImage As ImageSource
		Get
			Return _statusImage
		End Get
		Set(ByVal value As ImageSource)
			' The notification is raised even when the new value equals the old one.
			_statusImage = value
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(StatusImage)))
		End Set
	End Property
	Public Property FileName As String
	Public Property FullPath As String
	Public Property OutputFullPath As String
	Public Property ErrorMessage As String
	Public Property IconSource As ImageSource
End Class
