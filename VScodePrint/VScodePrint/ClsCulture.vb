' Records the thread's culture and UI culture when it is constructed, and picks a two-letter UI
' language code from the UI culture's name. OriginalCulture and OriginalUiCulture return the
' constructor's snapshot unchanged. ActiveCulture and UiLanguage return Nothing until
' SelectLanguage has run. Both steps log their results and pass any exception to
' AddInGlobals.ShowMessage instead of throwing.
Imports System.Globalization
Imports System.Threading
Imports App

Namespace VScodePrint
Public Class clsCulture

#Region "Declarations"

    Private Const strName As String = "clsCulture"


    Private myCurrentUICulture As CultureInfo
    Private ReadOnly myCurrentCulture As CultureInfo
    Private ReadOnly myCurrentCultureUI As CultureInfo
    Private strLanguageChar As String


#End Region 'Declarations

    ''' <summary>
    ''' Reads both cultures from the current thread, so the snapshot depends on the thread that
    ''' creates the object; the ReadOnly fields keep it fixed afterwards.
    ''' </summary>
    Friend Sub New()

        Dim strProcName As String = ""

        Try

            Call AddInGlobals.Logger.WriteEntry("Enter", strName, "")

            myCurrentCulture = Thread.CurrentThread.CurrentCulture
            myCurrentCultureUI = Thread.CurrentThread.CurrentUICulture

            Call AddInGlobals.Logger.WriteMessage(String.Format("CurrentCulture:" & vbTab & "{0}", myCurrentCulture))
            Call AddInGlobals.Logger.WriteMessage(String.Format("CurrentCultureUI:" & vbTab & "{0}", myCurrentCultureUI))

        Catch ex As Exception
            Call AddInGlobals.ShowMessage(ex, strProcName)

        End Try

    End Sub

    Friend Sub SelectLanguage()

        Dim strProcName As String = ""

        Try

            Call AddInGlobals.Logger.WriteEntry("Enter", strName, "")

            Dim currentCultureUI As CultureInfo = Thread.CurrentThread.CurrentUICulture

            Call AddInGlobals.Logger.WriteMessage(String.Format("CurrentCultureUI:" & vbTab & "{0}", currentCultureUI.Name))

            Dim searchText As String = currentCultureUI.Name
            ' En is the fallback: fr-FR keeps En, nl-BE becomes Nl and de-AT becomes De.
            strLanguageChar = "En"

            ' Culture names start in lower case ("nl-NL", "de-DE"), so the test ignores case.
            If searchText.StartsWith("Nl", StringComparison.OrdinalIgnoreCase) Then
                strLanguageChar = "Nl"
            End If

            If searchText.StartsWith("De", StringComparison.OrdinalIgnoreCase) Then
                strLanguageChar = "De"
            End If

            Call AddInGlobals.Logger.WriteMessage(String.Format("LanguageChar:" & vbTab & "{0}", strLanguageChar))

            ' ActiveCulture is updated only here, after the code is chosen, so an exception before
            ' this line leaves it unchanged.
            myCurrentUICulture = currentCultureUI

        Catch ex As Exception
            Call AddInGlobals.ShowMessage(ex, strProcName)

        End Try

    End Sub


    ''' <summary>
    ''' Returns Nothing until SelectLanguage completes; each later call replaces it with the
    ''' thread's UI culture at that moment.
    ''' </summary>
    Friend ReadOnly Property ActiveCulture() As CultureInfo
        Get
            Return myCurrentUICulture
        End Get
    End Property

    Friend ReadOnly Property OriginalCulture() As CultureInfo
        Get
            Return myCurrentCulture
        End Get
    End Property

    Friend ReadOnly Property OriginalUiCulture() As CultureInfo
        Get
            Return myCurrentCultureUI
        End Get
    End Property

    Friend ReadOnly Property UiLanguage() As String
        Get
            Return strLanguageChar
        End Get
    End Property


End Class
End Namespace
