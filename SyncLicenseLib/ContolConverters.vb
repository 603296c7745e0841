Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports DorleTra
Imports DorleTra.MELRADEXCommon

''' <summary>
''' Returns the converter parameter as the icon when the bound value converts to True, and Nothing
''' otherwise, so whatever object the binding passes as parameter is shown only for a true value.
''' </summary>
Public Class DisplayWarningIconConverter
    Implements IValueConverter
    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As System.Globalization.CultureInfo) _
                            As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim icon As Object = Nothing
        ' A Nothing value skips CBool and yields Nothing, so no icon is shown.
        If value IsNot Nothing Then
            If CBool(value) Then
                icon = parameter
            End If
        End If
        Return icon
    End Function
    ''' <summary>
    ''' The binding is one-way, so converting back is rejected.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' This converter takes several inputs left over, licensed, avail over..and then selected productid and spits out
''' the back row color - used for over counts where background of row is applied.
''' </summary>
''' <remarks></remarks>
Public Class LicenseGridRowBackgroundConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Reads the bound values in this order: Left, LicensedOver, Licensed, AvailOver, then the
    ''' product id; unset or unparsable counts stay 0.
    ''' </summary>
    Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim Left As Integer = 0
        Dim Licensed As Integer = 0
        Dim AvailOver As Integer = 0
        Dim LicensedOver As Integer = 0
        ' Used when the fifth binding is unset, which makes the later Left = 0 requirement apply.
        Dim productid As MELRADEXCommon.ProductIds = ProductIds.ICMFully
        Dim bg As Object = Nothing
        Try
            If values Is Nothing Then Return Nothing
            If values(0) IsNot DependencyProperty.UnsetValue Then Integer.TryParse(values(0).ToString(), Left)
            If values(1) IsNot DependencyProperty.UnsetValue Then Integer.TryParse(values(1).ToString(), LicensedOver)
            If values(2) IsNot DependencyProperty.UnsetValue Then Integer.TryParse(values(2).ToString(), Licensed)
            If values(3) IsNot DependencyProperty.UnsetValue Then Integer.TryParse(values(3).ToString(), AvailOver)
            If values(4) IsNot DependencyProperty.UnsetValue Then productid = values(4)
            ' With Left=1 and LicensedOver=2 the row turns Linen; with Left=0 it needs
            ' LicensedOver above 2, so 3 colors it and 2 does not.
            If LicensedOver > Left Then
                If Left > 0 Then
                    bg = New SolidColorBrush(Colors.Linen)
                ElseIf LicensedOver > 2 Then
                    bg = New SolidColorBrush(Colors.Linen)
                End If
            End If
            If AvailOver > Licensed Then
                ' For ICMFully with Left=5, AvailOver=4 and Licensed=3 this step adds no color;
                ' any other product would be colored.
                If productid <> ProductIds.ICMFully OrElse Left = 0 Then ' any other product - or icm with no left
                    bg = New SolidColorBrush(Colors.Linen)
                End If
            End If

        Catch ex As Exception
            ' Any failure, such as fewer than five values, is reported and whatever brush was
            ' already chosen is still returned.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
        ' Nothing means no brush, leaving the row's normal background.
        Return bg
    End Function

    ''' <summary>
    ''' Only one-way bindings are supported.
    ''' </summary>
    Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
