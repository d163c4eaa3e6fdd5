'########################################################################################################################
Public Class TORTERIOTranslate

#Region "Properties"

    ''' <summary>
    ''' Backing value for DestCultureInfo; getStringTranslated only checks whether it is Nothing.
    ''' </summary>
    Private Shared Property pDestCulture As System.Globalization.CultureInfo

#End Region


#Region "Methods"

    ''' <summary>
    ''' Both branches return SourceStr unchanged, so text passes through as given whatever culture
    ''' is set. The ByRef argument is not modified.
    ''' </summary>
    Public Shared Function getStringTranslated(ByRef SourceStr As String) As String

        If pDestCulture Is Nothing Then
            Return SourceStr
        Else
            Return SourceStr
        End If

    End Function
#End Region


#Region "Properties"
    ''' <summary>
    ''' Setting a culture currently has no effect on what getStringTranslated returns.
    ''' </summary>
    Public Shared Property DestCultureInfo() As System.Globalization.CultureInfo
        Get
            Return pDestCulture
        End Get
        Set(ByVal value As System.Globalization.CultureInfo)
            pDestCulture = value
        End Set
    End Property


#End Region


    '###########################################################################

End Class
'########################################################################################################################
