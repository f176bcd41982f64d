/*
 * Merges PDF byte arrays into one new PDF by importing every page of each input, in list order,
 * onto a page of its own. Pages are A4 by default, or a size converted from a System.Drawing.Size.
 * The public overloads all end in the private Rectangle version, which writes to a memory stream
 * and returns its bytes.
 */
using System;
using System.IO;
using System.Collections.Generic;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace CalmeFen.Libs
{
    public class PdfUtils
    {
        public static Byte[] ConcatPDFs(Byte[] pdf1, Byte[] pdf2)
        {
            List<Byte[]> lstpdfs = new List<Byte[]>() {pdf1,pdf2};
            return PdfUtils.ConcatPDFs(lstpdfs);
        }

        public static Byte[] ConcatPDFs(List<Byte[]> pdf)
        {
            return ConcatPDFs(pdf, PageSize.A4);
        }

        public static Byte[] ConcatPDFs(List<Byte[]> pdf, System.Drawing.Size pageSize)
        {
            Rectangle rectPageSize = SizeToRectangle(pageSize);
            return ConcatPDFs(pdf, rectPageSize);
        }

        private static Rectangle SizeToRectangle(System.Drawing.Size pageSize)
        {
            try
            {
                // Example: Size(210, 297) becomes a 598.5 by 846.45 rectangle. On any exception
                // null is returned, and the merge then leaves the document's page size unset.
                float width = pageSize.Width * 2.85f;
                float height = pageSize.Height * 2.85f;
                return new Rectangle(width, height);
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static Byte[] ConcatPDFs(List<Byte[]> pdf, Rectangle pageSize)
        {
            Byte[] Ret; 

            using (MemoryStream stream = new MemoryStream())
            { 
                Document doc = new Document(); 
                PdfWriter writer = PdfWriter.GetInstance(doc, stream); 
                if (pageSize is not null) doc.SetPageSize(pageSize);
                doc.Open(); 
                PdfContentByte cb = writer.DirectContent; 

                foreach (Byte[] p in pdf)
                { 
                    PdfReader reader = new PdfReader(p);

                    int numberOfPages = reader.NumberOfPages;
                    for (int page = 1; page <= numberOfPages; page++)
                    {
                        // The size is set before NewPage because it applies to the page that
                        // NewPage starts.
                        if (pageSize is not null) doc.SetPageSize(pageSize);

                        doc.NewPage();
                        PdfImportedPage importedPage = writer.GetImportedPage(reader, page);
                        // The identity matrix places the imported page at the origin without
                        // scaling or rotation.
                        cb.AddTemplate(importedPage, 1, 0, 0, 1, 0, 0);
                    }
                }

                // Closing the document completes the PDF before the stream's bytes are copied out.
                doc.Close();
                Ret = stream.ToArray();
                stream.Flush();
                stream.Dispose();
            }

            return Ret;
        }
    }
}
