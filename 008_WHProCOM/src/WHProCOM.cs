/*
 * Exposes the warehouse database to COM clients under the ProgId WHProCOM.SQLConsole. Each
 * interface method passes its query and optional parameters unchanged to a single WarehousePro
 * instance created with the object, and returns that instance's result as is. No connection work
 * happens here, because WarehousePro sets itself up on the first call.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace WHProCOM
{
    //interface declaration
    [Guid("79A8AE63-D1AA-4D5F-931D-65E8452B51BC")]
    public interface IWHProCOMInterface
    {
	    /// <summary>
	    /// COM has no method overloading, so each plain and parameterized pair gets its own DispId.
	    /// Late-bound clients call by these numbers, so renumbering them changes which method an
	    /// existing caller reaches.
	    /// </summary>
	    [DispId(1)]
	    DbDataReader ExecuteReader(string query);

	    [DispId(2)]
	    DbDataReader ExecuteReader(string query, params object[] parameters);

	    [DispId(3)]
	    DataSet ExecuteDataSet(string query);

	    [DispId(4)]
	    DataSet ExecuteDataSet(string query, params object[] parameters);

	    [DispId(5)]
	    object ExecuteScalar(string query);

	    [DispId(6)]
	    object ExecuteScalar(string query, params object[] parameters);

	    [DispId(7)]
	    int ExecuteQuery(string query);

	    [DispId(8)]
	    int ExecuteQuery(string query, params object[] parameters);
    }

    //interface implementation
    [Guid("A5B9742B-F9A0-41B7-8FF9-8086323C07E5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("WHProCOM.SQLConsole")]

    public class WHProCOM : IWHProCOMInterface
    {
        /// <summary>
        /// Creating WarehousePro does no registry, file or database work, so constructing the COM
        /// object succeeds even when the configuration is broken. Errors surface on the first query
        /// instead.
        /// </summary>
        private readonly WarehousePro _whpro;

        public WHProCOM()
        {
            _whpro = new WarehousePro();
        }

        ~WHProCOM()
        {
            try
            {
                GC.Collect();
                GC.SuppressFinalize(this);
            }
            catch{}
        }
	    
        public DbDataReader ExecuteReader(string query)
        {
            return _whpro.ExecuteReader(query);
        }

        public DbDataReader ExecuteReader(string query, params object[] parameters)
        { 
            return _whpro.ExecuteReader(query, parameters);
        }

        public DataSet ExecuteDataSet(string query)
        {
            return _whpro.ExecuteDataSet(query);
        }

        public DataSet ExecuteDataSet(string query, params object[] parameters)
        {
            return _whpro.ExecuteDataSet(query, parameters);
        }

        public object ExecuteScalar(string query)
        {
            return _whpro.ExecuteScalar(query);
        }

        public object ExecuteScalar(string query, params object[] parameters)
        {
            return _whpro.ExecuteScalar(query, parameters);
        }

        public int ExecuteQuery(string query)
        {
            return _whpro.ExecuteQuery(query);
        }

        public int ExecuteQuery(string query, params object[] parameters)
        {
            return _whpro.ExecuteQuery(query, parameters);
        }
    }
}
