// Hands the PDF to the viewer page; FormDocumentPDF puts the PDF, a quoted Base64 string, in place of the placeholder.
signer.load({Data});
