using System;
using System.Data;
using System.Data.Common;
using Microsoft.VisualBasic;
using Xunit;

namespace Enterprise.Tests
{
    // 008: a COM client's SQL on the warehouse database through the class registered as WHProCOM.SQLConsole.
    public class Part008Tests
    {
        static dynamic Console()
        {
            TestHost.NewDatabase();
            return Interaction.CreateObject("WHProCOM.SQLConsole");
        }

        [Fact]
        public void QueriesRunWithAndWithoutParameters()
        {
            dynamic console = Console();
            Assert.Equal(1, console.ExecuteQuery("INSERT INTO goodsgroups (Name, Code) VALUES ('Drinks', '002')"));
            Assert.Equal(2, console.ExecuteQuery("INSERT INTO goodsgroups (Name, Code) SELECT Name || ?, Code || ? FROM goodsgroups WHERE Code = ? OR Code = ?", "x", "9", "001", "002"));
            Assert.Equal("Drinks", console.ExecuteScalar("SELECT Name FROM goodsgroups WHERE Code = '002'"));
            Assert.Equal(4, Convert.ToInt32(console.ExecuteScalar("SELECT COUNT(*) FROM goodsgroups WHERE Code LIKE ?", "00%")));
            DataSet all = console.ExecuteDataSet("SELECT Name FROM goodsgroups ORDER BY ID");
            Assert.Equal(4, all.Tables[0].Rows.Count);
            DataSet one = console.ExecuteDataSet("SELECT Name FROM goodsgroups WHERE Code = ?", "0029");
            Assert.Equal("Drinksx", one.Tables[0].Rows[0]["Name"]);
            using (DbDataReader reader = console.ExecuteReader("SELECT Code FROM goodsgroups WHERE Name = ?", "Defaultx"))
            {
                Assert.True(reader.Read());
                Assert.Equal("0019", reader["Code"]);
            }
            using (DbDataReader reader = console.ExecuteReader("SELECT COUNT(*) FROM goodsgroups"))
            {
                Assert.True(reader.Read());
                Assert.Equal(4, Convert.ToInt32(reader[0]));
            }
        }
    }
}
