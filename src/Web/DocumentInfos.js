// Posts FireSignature with the current PDF (Base64) back to FormDocumentPDF.
signer.documentInfos();
