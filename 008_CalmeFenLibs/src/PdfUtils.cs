/*
 * Merges PDF documents held as byte arrays into one with iTextSharp, importing each source page
 * and drawing it on a new page of a fixed size. The public overloads all lead to the private
 * Rectangle version. Two arrays become a list, a list alone uses A4, and a System.Drawing.Size is
 * first scaled to a Rectangle.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace CalmeFen.Libs
{
    public class PdfUtils
    {
        public static byte[] ConcatPDFs(byte[] pdf1, byte[] pdf2)
        {
            List<byte[]> pdfs = new List<byte[]>();
            pdfs.Add(pdf1);
            pdfs.Add(pdf2);
            return ConcatPDFs(pdfs);
        }

        public static byte[] ConcatPDFs(List<byte[]> pdf)
        {
            return ConcatPDFs(pdf, PageSize.A4);
        }

        public static byte[] ConcatPDFs(List<byte[]> pdf, System.Drawing.Size pageSize)
        {
            Rectangle iTextSize = SizeToRectangle(pageSize);
            return ConcatPDFs(pdf, iTextSize);
        }

        /// <summary>
        /// Each dimension is multiplied by 2.85, so 210 by 297 becomes 598.5 by 846.45. On an
        /// exception null is returned, and the document then keeps its default size.
        /// </summary>
        private static Rectangle SizeToRectangle(System.Drawing.Size pageSize)
        {
            try
            {
                float w = pageSize.Width * 2.85f;
                float h = pageSize.Height * 2.85f;
                Rectangle result = new Rectangle(w, h);
                return result;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static byte[] ConcatPDFs(List<byte[]> pdf, Rectangle pageSize)
        {
            byte[] retorno;
            using (MemoryStream memoryStream = new MemoryStream())
            {
                Document document = new Document();
                PdfWriter writer = PdfWriter.GetInstance(document, memoryStream);
                if (pageSize != null) document.SetPageSize(pageSize);
                document.Open();
                PdfContentByte cb = writer.DirectContent;
                PdfImportedPage page;
                PdfReader reader;
                foreach (byte[] p in pdf)
                {
                    reader = new PdfReader(p);
                    int size = reader.NumberOfPages;
                    for (int i = 1; i <= size; i++)
                    {
                        // SetPageSize affects the next page created, so it is set before each
                        // NewPage.
                        if (pageSize != null) document.SetPageSize(pageSize);
                        document.NewPage();
                        page = writer.GetImportedPage(reader, i);
                        // Each imported page is drawn at the lower-left corner without scaling.
                        cb.AddTemplate(page, 0, 0);
                    }
                }
                document.Close();
                // The bytes are taken after Close, once the PDF is complete; MemoryStream.ToArray
                // still works on a closed stream.
                retorno = memoryStream.ToArray();
                memoryStream.Flush();
                memoryStream.Dispose();
            }
            return retorno;
        }
    }
}
