// Hands the PDF to the viewer page; FormDocumentPDF replaces {Data} with the PDF as a Base64 string.
signer.load({Data});
