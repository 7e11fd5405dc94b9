' Holds shared state for the email client form: a localization object and a string list, each
' common to every instance.
Imports Pronto.ERP.Bll.EntityWrappers
Imports Pronto.ERP.Bll
Imports Pronto.ERP.Bll.Dml

Imports ProntoFTI
Imports ProntoMobileClient
Imports DirectEmailClient
Imports DirectEmailClient.clsEmailAccounts
Imports ePocketEnterpriseFramework
Imports ProntoMobileClient.Constants


Partial Public Class frmDirectEmailClient

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' One instance shared across all forms of this class; Friend keeps it within this assembly.
    ''' </summary>
    Friend Shared localization As New clsEmailClientStrings
    ''' <summary>
    ''' Starts empty, and entries persist across form instances.
    ''' </summary>
    Public Shared listofShownForms As New List(Of String)


End Class
