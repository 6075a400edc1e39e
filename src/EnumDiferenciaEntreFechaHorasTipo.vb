' Selects how a difference between two date-times is expressed.
Option Strict On
Option Explicit On

Imports System

Public Enum EnumDiferenciaEntreFechaHorasTipo
    pDiferenciaEntreFechaHorasTipoFormatoFechaHora = 0 'dd/MM/yyyy HH:mm:ss
    pDiferenciaEntreFechaHorasTipoMinutos = 1
End Enum
