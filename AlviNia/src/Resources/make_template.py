#!/usr/bin/env python3
"""Writes template.docx beside this script: the library's built-in invoice template
(My.Resources.template), the plainest DOCX that carries every placeholder that class XML
fills (XML.Word*.vb). Run once when the placeholders change; the .docx is shipped."""
import os
import zipfile
from xml.sax.saxutils import escape

W = 'xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main"'


def para(text, bold=False, size=None):
    rpr = ''
    if bold or size:
        rpr = '<w:rPr>' + ('<w:b/>' if bold else '') + (f'<w:sz w:val="{size}"/>' if size else '') + '</w:rPr>'
    return f'<w:p><w:r>{rpr}<w:t xml:space="preserve">{escape(text)}</w:t></w:r></w:p>'


def cell(*lines, bold=False):
    return '<w:tc>' + ''.join(para(t, bold) for t in lines) + '</w:tc>'


def table(header, row):
    border = ''.join(f'<w:{s} w:val="single" w:sz="4" w:space="0" w:color="000000"/>'
                     for s in ('top', 'left', 'bottom', 'right', 'insideH', 'insideV'))
    return ('<w:tbl><w:tblPr><w:tblW w:w="5000" w:type="pct"/><w:tblBorders>' + border + '</w:tblBorders></w:tblPr>'
            '<w:tblGrid>' + '<w:gridCol/>' * len(header) + '</w:tblGrid>'
            '<w:tr>' + ''.join(cell(h, bold=True) for h in header) + '</w:tr>'
            '<w:tr>' + ''.join(cell(*c) for c in row) + '</w:tr></w:tbl>')


def party(role, who, bank):
    return [
        para(role, bold=True),
        para(f'[{who}.Name]'),
        para(f'[{who}.PersonName] [{who}.Department]'),
        para(f'[{who}.AddressLine1] [{who}.AddressLine2] [{who}.AddressLine3]'),
        para(f'[{who}.PostCode] [{who}.City] [{who}.Country]'),
        para(f'Phone: [{who}.Telephone] Fax: [{who}.fax] E-mail: [{who}.Email] [{who}.URIUniversalCommunication]'),
        para(f'Tax number: [{who}.TAXNumber] VAT ID: [{who}.TAXNumber1] ID: [{who}.ID] Global ID: [{who}.GlobalID]'),
        para(f'Bank: [{bank}.Bankname] IBAN: [{bank}.IBAN] BIC: [{bank}.BIC] BLZ: [{bank}.BLZ]'),
    ]


body = [para('[Document_Name] [Document_ID]', bold=True, size=32),
        para('Invoice number: [Document_ID]  Invoice date: [Document_Date]'),
        para('Delivery date: [ActualDeliveryDate]  Billing period: [BillingPeriodStart] - [BillingPeriodEnd]'),
        para('Printed: [FormattedDateString] ([ShortDateString], [LongDateString])')]
body += party('Seller', 'Seller', 'Creditor')
body += party('Buyer', 'Buyer', 'Debtor')
body += [para('Buyer reference: [BuyerReference] [Buyer.BuyerReference]  Leitweg-ID: [LeitwegID] [Buyer.LeitwegID]'),
         para('Items', bold=True),
         table(['Pos.', 'Item', 'Quantity', 'Price', 'Allowance', 'VAT %', 'Total'],
               [['[Product.LineID]'],
                ['[Product.Name]', '[Product.Description]', 'Seller ID: [SellerAssignedID] Buyer ID: [BuyerAssignedID]', '[Product.Note]'],
                ['[BilledQuantity] [UnitCode]'],
                ['[NetPriceProductTradePrice] per [BasisQuantity]', 'Gross: [GrossPriceProductTradePrice]'],
                ['[ProductAllowancePercent] % [ProductAllowanceAmount] of [ProductAllowanceBasis]', '[ProductAllowanceReason]'],
                ['[Product.Tax]'],
                ['[Product.TotalAmount] [Product.Currency]']]),
         para('Line total: [LineTotalAmount] [InvoiceCurrencyCode]'),
         para('Allowances: [AllowanceTotalAmount]  Charges: [ChargeTotalAmount]'),
         para('Tax basis: [TaxBasisTotalAmount]  VAT [VatRate] % on [BasisAmount] (lines [LineTotalBasisAmount]): [CalculatedAmount]'),
         para('Tax total: [TaxTotalAmount]'),
         para('Grand total: [GrandTotalAmount]  Prepaid: [TotalPrepaidAmount]', bold=True),
         para('Amount due: [DuePayableAmount] [InvoiceCurrencyCode]', bold=True),
         para('Payment terms: [PaymentTerms]  Due date: [DueDate]  Payment reference: [PaymentReference]'),
         para('[Document_Note]'),
         para('[Comment]'),
         '<w:sectPr><w:pgSz w:w="11906" w:h="16838"/>'
         '<w:pgMar w:top="1134" w:right="1134" w:bottom="1134" w:left="1134" w:header="708" w:footer="708" w:gutter="0"/></w:sectPr>']

files = {
    '[Content_Types].xml':
        '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<Types xmlns="http://schemas.openxmlformats.org/package/2006/content-types">'
        '<Default Extension="rels" ContentType="application/vnd.openxmlformats-package.relationships+xml"/>'
        '<Default Extension="xml" ContentType="application/xml"/>'
        '<Override PartName="/word/document.xml" '
        'ContentType="application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml"/></Types>',
    '_rels/.rels':
        '<?xml version="1.0" encoding="UTF-8" standalone="yes"?>'
        '<Relationships xmlns="http://schemas.openxmlformats.org/package/2006/relationships">'
        '<Relationship Id="rId1" Type="http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument" '
        'Target="word/document.xml"/></Relationships>',
    'word/document.xml':
        f'<?xml version="1.0" encoding="UTF-8" standalone="yes"?><w:document {W}><w:body>' + ''.join(body) + '</w:body></w:document>',
}

out = os.path.join(os.path.dirname(os.path.abspath(__file__)), 'template.docx')
with zipfile.ZipFile(out, 'w', zipfile.ZIP_DEFLATED) as z:
    for name, text in files.items():
        z.writestr(zipfile.ZipInfo(name, (2024, 1, 1, 0, 0, 0)), text.encode('utf-8'), zipfile.ZIP_DEFLATED)
print(out)
