' Option Strict and Newtonsoft.Json attributes map a compact JSON payload, whose keys are short
' codes, onto COM-visible classes with descriptive property names. QrCode is the root and holds
' DatiAnagrafici (with a nested DomicilioFiscale), a generation timestamp and an Sdi object.
' Serializing or deserializing a QrCode walks these nested objects by reference.
Option Explicit On
Option Strict On
Imports Newtonsoft.Json

Namespace ElectronicEnvoice

    <Microsoft.VisualBasic.ComClass()> Public Class QrCode
        <JsonProperty("anag")> Public Property DatiAnagrafici As DatiAnagrafici
        ''' <summary>
        ''' DateTimeOffset keeps the UTC offset written in the "dtGenQr" value instead of converting
        ''' it to local time.
        ''' </summary>
        <JsonProperty("dtGenQr")> Public Property DataGenerazioneQrCode As DateTimeOffset
        <JsonProperty("SDI")> Public Property Sdi As Sdi
    End Class

    <Microsoft.VisualBasic.ComClass()> Public Class DatiAnagrafici
        ''' <summary>
        ''' "naz" appears here and in DomicilioFiscale without conflict, because each JSON key is
        ''' matched only within its own object.
        ''' </summary>
        <JsonProperty("naz")> Public Property IdPaese As String
        <JsonProperty("cf")> Public Property CodiceFiscale As String
        <JsonProperty("piva")> Public Property PartitaIva As String
        <JsonProperty("denom")> Public Property Denominazione As String
        <JsonProperty("domFisc")> Public Property DomicilioFiscale As DomicilioFiscale
    End Class

    <Microsoft.VisualBasic.ComClass()> Public Class DomicilioFiscale
        <JsonProperty("prov")> Public Property Provincia As String
        <JsonProperty("cap")> Public Property Cap As String
        <JsonProperty("com")> Public Property Comune As String
        <JsonProperty("ind")> Public Property Indirizzo As String
        <JsonProperty("naz")> Public Property Nazione As String
    End Class

    <Microsoft.VisualBasic.ComClass()> Public Class Sdi
        <JsonProperty("pec")> Public Property IndirizzoPec As String
        <JsonProperty("cod")> Public Property CodiceSdI As String
    End Class

End Namespace
