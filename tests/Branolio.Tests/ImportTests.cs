/*
 * Importing products: a file with a good row, a code the company already has and a VAT rate other
 * than 13 or 0 is marked OK, Duplicate and Error and is refused; once mended it imports in one go.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MiniExcelLibs;
using Xunit;
using Zenretra.Core;

namespace Branolio.Tests
{
    public class ImportTests
    {
        [Fact]
        public void Products_file_is_checked_refused_and_imported_after_mending()
        {
            TestEnv.NewCompany();
            ProductService.Save(0, "P1", "Existing soap", "", "pcs", 10, 12, 13, 0, 0);
            string csv = Path.Combine(TestEnv.Root, "products-" + System.Guid.NewGuid().ToString("N") + ".csv");
            File.WriteAllText(csv, "Code,Name,Unit,VAT %,Sales Price\r\nA1,Rice,kg,13,\"1,200\"\r\n\r\nP1,Soap again,pcs,13,5\r\nB2,Oil,ltr,5,100\r\n");

            List<ImportRow> rows = ImportService.Load(csv, true);
            Assert.Equal(new[] { "OK", "Duplicate", "Error" }, rows.Select(r => r.Status));
            Assert.Equal(new[] { 2, 4, 5 }, rows.Select(r => r.ExcelRow));
            Assert.Contains("VAT", rows[2].Message);
            Assert.Throws<BizException>(() => ImportService.Import(rows, true));
            Assert.Equal(1, App.Db.ScalarLong("SELECT COUNT(*) FROM products WHERE code IN ('P1','A1','B2')"));

            // mended as a workbook: the duplicate row deleted, the rate corrected
            string xlsx = Path.ChangeExtension(csv, ".xlsx");
            MiniExcel.SaveAs(xlsx, new[]
            {
                new Dictionary<string, object> { { "Code", "A1" }, { "Name", "Rice" }, { "Unit", "kg" }, { "VAT %", 13 }, { "Sales Price", 1200 } },
                new Dictionary<string, object> { { "Code", "B2" }, { "Name", "Oil" }, { "Unit", "ltr" }, { "VAT %", 0 }, { "Sales Price", 100 } },
            });
            rows = ImportService.Load(xlsx, true);
            Assert.All(rows, r => Assert.Equal("OK", r.Status));
            Assert.Equal(2, ImportService.Import(rows, true));
            Assert.Equal(1200, App.Db.ScalarDouble("SELECT sales_price FROM products WHERE code='A1'"));
            Assert.Equal(0, App.Db.ScalarDouble("SELECT vat_rate FROM products WHERE code='B2'"));
        }
    }
}
