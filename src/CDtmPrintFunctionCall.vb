' Extends the runtime function call with a PrintChilds flag. The second constructor hands an
' existing call to the base constructor, and the flag starts False in both constructors.
Option Strict
Option Explicit

Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' DTM function call used for printing
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmPrintFunctionCall : Inherits CRTFunctionCall
    Public Sub New()
        MyBase.New()

    End Sub 'new

    Public Sub New(ByVal aFuncCall As CRTFunctionCall)
        MyBase.New(aFuncCall)

    End Sub 'new

    Private m_PrintChilds As Boolean
    Public Property PrintChilds() As Boolean
        Get
            Return m_PrintChilds
        End Get

        Set(ByVal Value As Boolean)
            m_PrintChilds = Value
        End Set
    End Property

End Class 'CDtmPrintFunctionCall
