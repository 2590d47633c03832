''' <summary>
''' Famiglia dei lettori collegati (chiave Tipo_Dispositivo del file di configurazione), inviata
''' anche al servizio come TipoDispositivo. I valori non compaiono nel codice: 3 e 4 sono già
''' usati dal servizio per i monitor (Buffer_Terminali), quindi i lettori prendono 1 e 2.
''' </summary>
Public Enum TipoDevice
    SP = 1
    PW1000 = 2
End Enum
