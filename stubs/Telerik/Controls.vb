' Stand-in for Telerik UI for WPF, which no registry here serves: only the controls and members that
' src/ uses, under the same XML namespace, each built on the plain WPF control that it stands for.
' EmptyText and WatermarkContent are kept, not drawn.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

Public Class RadButton
	Inherits Button
End Class

Public Class RadComboBox
	Inherits ComboBox

	Public Shared ReadOnly EmptyTextProperty As DependencyProperty = DependencyProperty.Register("EmptyText", GetType(String), GetType(RadComboBox))

	Public Property EmptyText As String
		Get
			Return GetValue(EmptyTextProperty)
		End Get
		Set(value As String)
			SetValue(EmptyTextProperty, value)
		End Set
	End Property
End Class

Public Class RadWatermarkTextBox
	Inherits TextBox

	Public Shared ReadOnly WatermarkContentProperty As DependencyProperty = DependencyProperty.Register("WatermarkContent", GetType(Object), GetType(RadWatermarkTextBox))

	Public Property WatermarkContent As Object
		Get
			Return GetValue(WatermarkContentProperty)
		End Get
		Set(value As Object)
			SetValue(WatermarkContentProperty, value)
		End Set
	End Property
End Class

''' <summary>
''' Shows its content, which it disables, under a wait cursor, while it is busy.
''' </summary>
Public Class RadBusyIndicator
	Inherits ContentControl

	Public Property BusyContent As Object

	Public Property IsBusy As Boolean
		Get
			Return Not IsEnabled
		End Get
		Set(value As Boolean)
			IsEnabled = Not value
			Cursor = If(value, Cursors.Wait, Nothing)
		End Set
	End Property
End Class

Public Class RadRangeBaseValueChangedEventArgs
	Inherits EventArgs
End Class

''' <summary>
''' A number box: Value takes the text when the box loses focus, held at Minimum or above and
''' rounded when IsInteger; the text and ValueChanged follow Value.
''' </summary>
Public Class RadNumericUpDown
	Inherits TextBox

	Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double?), GetType(RadNumericUpDown),
		New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged))

	Public Property IsInteger As Boolean
	Public Property Minimum As Double
	Public Event ValueChanged As EventHandler(Of RadRangeBaseValueChangedEventArgs)

	Public Property Value As Double?
		Get
			Return GetValue(ValueProperty)
		End Get
		Set(value As Double?)
			SetValue(ValueProperty, value)
		End Set
	End Property

	Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
		Dim tNumber As Double

		MyBase.OnLostFocus(e)
		If Double.TryParse(Text, tNumber) Then Value = Math.Max(Minimum, If(IsInteger, Math.Round(tNumber), tNumber))
		Text = Convert.ToString(Value)
	End Sub

	Private Shared Sub OnValuePropertyChanged(Box As DependencyObject, e As DependencyPropertyChangedEventArgs)
		CType(Box, RadNumericUpDown).OnValueChanged()
	End Sub

	Private Sub OnValueChanged()
		Text = Convert.ToString(Value)
		RaiseEvent ValueChanged(Me, New RadRangeBaseValueChangedEventArgs)
	End Sub
End Class
