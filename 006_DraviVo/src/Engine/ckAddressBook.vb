Option Strict Off
Imports System.IO

''' <summary>
''' Endpoints of the outside services the program talks to (vendor cloud, wiki, feedback, purchase pages).
''' The values come from a plain settings file, AddressBook.cfg (lines "Key=Value"), beside Dralanex.cfg;
''' without it every service points at this machine (http://127.0.0.1). DecodeConfig returns the value as it is.
''' </summary>
Public Class ckAddressBook

    ''' <summary>A legacy document server (Elvenix = Thuban).</summary>
    Public Class ckAddressBookServer
        ''' <summary>
        ''' Set by GetConfig from either spelling of their keys; the endpoint default stays when the
        ''' file has no such key.
        ''' </summary>
        Public ElvenixProxy As String = ""
        Public ElvenixPreviousURL As String = ""
        Public ElvenixEndPoint As String = "http://127.0.0.1:8085/"
        Public ElvenixUserName As String = ""
        Public ElvenixUserPass As String = ""
        ''' <summary>
        ''' The Thuban properties are read-only aliases of the Elvenix fields, so changing a value
        ''' means setting the Elvenix field.
        ''' </summary>
        Public ReadOnly Property ThubanProxy As String
            Get
                Return ElvenixProxy
            End Get
        End Property
        Public ReadOnly Property ThubanPreviousURL As String
            Get
                Return ElvenixPreviousURL
            End Get
        End Property
        Public ReadOnly Property ThubanEndPoint As String
            Get
                Return ElvenixEndPoint
            End Get
        End Property
        Public ReadOnly Property ThubanUserName As String
            Get
                Return ElvenixUserName
            End Get
        End Property
        Public ReadOnly Property ThubanUserPass As String
            Get
                Return ElvenixUserPass
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One instance sits behind both oElvenixLegacy and oThubanLegacy, so a change through one is
    ''' seen through the other.
    ''' </summary>
    Public oElvenixLegacy As New ckAddressBookServer
    Public ReadOnly Property oThubanLegacy As ckAddressBookServer
        Get
            Return oElvenixLegacy
        End Get
    End Property

    ''' <summary>
    ''' These defaults stay when AddressBook.cfg is missing or lacks the key.
    ''' </summary>
    Public sURLDralanexWiki As String = "http://127.0.0.1/wiki"
    Public sURLDralanexFeedback As String = "http://127.0.0.1/feedback"
    Public sURLDralanexPurchase As String = "http://127.0.0.1/purchase"
    Public sURLElvenixCloud As String = "http://127.0.0.1/cloud"
    Public sURLThubanInfo As String = "http://127.0.0.1/info"
    ''' <summary>
    ''' Alias of sURLDralanexWiki; the key urlcaptikawiki also writes that field.
    ''' </summary>
    Public ReadOnly Property sURLCaptikaWiki As String
        Get
            Return sURLDralanexWiki
        End Get
    End Property

    ''' <summary>Loads AddressBook.cfg; result gets an error text when the file cannot be read.</summary>
    Public Function GetConfig(ByRef result As String) As Boolean
        Try
            ' The file is looked for in the configuration folder given by ckConfig.
            Dim path As String = System.IO.Path.Combine(Functions.ckConfig.DralanexPathConfigGet(), "AddressBook.cfg")
            ' A missing file is not an error: the defaults stand and the call succeeds.
            If Not File.Exists(path) Then Return True
            For Each line As String In File.ReadAllLines(path)
                ' Split at the first "=", so a value may itself contain "=".
                Dim i As Integer = line.IndexOf("="c)
                ' Skips comment lines and lines without a key: no "=" gives -1, and a leading "="
                ' gives 0.
                If line.TrimStart().StartsWith("#") OrElse i < 1 Then Continue For
                Dim key As String = line.Substring(0, i).Trim()
                Dim value As String = line.Substring(i + 1).Trim()
                ' Keys match without regard to case after trimming. Unknown keys are ignored, and
                ' a repeated key keeps its last value.
                Select Case key.ToLowerInvariant()
                    Case "elvenixproxy", "thubanproxy" : oElvenixLegacy.ElvenixProxy = value
                    Case "elvenixpreviousurl", "thubanpreviousurl" : oElvenixLegacy.ElvenixPreviousURL = value
                    Case "elvenixendpoint", "thubanendpoint" : oElvenixLegacy.ElvenixEndPoint = value
                    Case "elvenixusername", "thubanusername" : oElvenixLegacy.ElvenixUserName = value
                    Case "elvenixuserpass", "thubanuserpass" : oElvenixLegacy.ElvenixUserPass = value
                    Case "urldralanexwiki", "urlcaptikawiki" : sURLDralanexWiki = value
                    Case "urldralanexfeedback" : sURLDralanexFeedback = value
                    Case "urldralanexpurchase" : sURLDralanexPurchase = value
                    Case "urlelvenixcloud" : sURLElvenixCloud = value
                    Case "urlthubaninfo" : sURLThubanInfo = value
                End Select
            Next
            Return True
        Catch ex As Exception
            ' result is written only on failure; values read before the error stay set.
            result = "ckAddressBook.GetConfig: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The address book holds plain values: returns the value unchanged.</summary>
    Public Function DecodeConfig(value As String) As String
        Return value
    End Function
End Class
