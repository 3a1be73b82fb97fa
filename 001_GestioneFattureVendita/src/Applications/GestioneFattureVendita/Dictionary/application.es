<?xml version="1.0" encoding="utf-8"?>
<dictionary>
<item key="compostoda">Compuesto por</item>
<item key="dataddt">Fecha albarán</item>
<item key="numddt">Núm. albarán</item>
<item key="pelsaviaspagna_annotazioni">Anotaciones</item>
<item key="pelsaviaspagna_articolo">Artículo</item>
<item key="pelsaviaspagna_aspettobeni">Aspecto de los bienes</item>
<item key="pelsaviaspagna_causale">Concepto</item>
<item key="pelsaviaspagna_cliente">Cliente</item>
<item key="pelsaviaspagna_codfis">NIF</item>
<item key="pelsaviaspagna_colli">Bultos</item>
<item key="pelsaviaspagna_continuaallaprossimapagina">Continúa en la página siguiente</item>
<item key="pelsaviaspagna_datafattura">Fecha factura</item>
<item key="pelsaviaspagna_di">de</item>
<item key="pelsaviaspagna_fattura">Factura</item>
<item key="pelsaviaspagna_imponibile">Base imponible</item>
<item key="pelsaviaspagna_importo">Importe</item>
<item key="pelsaviaspagna_imposta">Cuota</item>
<item key="pelsaviaspagna_indirizzoalternativo">Dirección alternativa</item>
<item key="pelsaviaspagna_intestatario">Titular</item>
<item key="pelsaviaspagna_iva">IVA</item>
<item key="pelsaviaspagna_modalitaconsegna">Condiciones de entrega</item>
<item key="pelsaviaspagna_modalitapagamento">Forma de pago</item>
<item key="pelsaviaspagna_modalitaspedizione">Forma de envío</item>
<item key="pelsaviaspagna_notacredito">Nota de crédito</item>
<item key="pelsaviaspagna_numerofattura">Número factura</item>
<item key="pelsaviaspagna_pagina">Página</item>
<item key="pelsaviaspagna_peso">Peso</item>
<item key="pelsaviaspagna_piva">NIF-IVA</item>
<item key="pelsaviaspagna_prezzo">Precio</item>
<item key="pelsaviaspagna_qt">Cant.</item>
<item key="pelsaviaspagna_scadenze">Vencimientos</item>
<item key="pelsaviaspagna_sconti">Descuentos</item>
<item key="pelsaviaspagna_vettore">Transportista</item>
</dictionary>
