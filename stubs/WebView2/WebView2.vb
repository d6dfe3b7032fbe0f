' Stand-in for the WebView2 control of the Microsoft.Web.WebView2.WinForms package, whose runtime is
' Windows only. Its CoreWebView2 drives Debian's chromium headless (CoreWebView2.vb).
Imports System.ComponentModel
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1

        ''' <summary>
        ''' Nothing until EnsureCoreWebView2Async completes, as in WebView2.
        ''' </summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2

        ''' <summary>
        ''' Starts chromium once. Events of the CoreWebView2 are raised on the calling (UI) thread.
        ''' </summary>
        Public Async Function EnsureCoreWebView2Async() As Task
            If _CoreWebView2 IsNot Nothing Then Return
            _CoreWebView2 = Await Core.CoreWebView2.StartAsync(SynchronizationContext.Current)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' chromium ends with the control.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then _CoreWebView2?.Close()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
