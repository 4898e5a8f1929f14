/*
 * Maps rows from data readers onto objects of a caller-chosen class by reflection. DBHelper runs a
 * command and reads either its first row or all of its rows. For each row it creates an object and
 * fills its properties, using either DBFieldAttribute markings on the class or a Mapper holding
 * "Property=Field" strings. A value is assigned directly when its runtime type equals the property
 * type and is converted with Convert.ChangeType otherwise. DBNull values leave the property as it
 * was. DataReaderExtensionMethods adds a column-existence test for SQL Server readers.
 */
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Collections.Generic;

namespace Sylanix.Base
{
    /// <summary>
    /// Holds mapping strings of the form "Property=Field". The part before the equals sign names a
    /// property, and the part after it names a reader column.
    /// </summary>
    public class Mapper
    {
        private List<string> mMappingInfo;

        public Mapper()
        {
            mMappingInfo = new List<string>();
        }

        public void Add(params string[] mappings)
        {
            // Entries are appended as given. Duplicates are kept, and strings without an equals
            // sign are accepted here but make GetField throw an IndexOutOfRangeException.
            foreach (string item in mappings)
            {
                mMappingInfo.Add(item);
            }
        }

        public string[] MappingInformation
        {
            get
            {
                // Returns a copy, so callers cannot change the stored list through the array.
                string[] items = new string[mMappingInfo.Count];
                mMappingInfo.CopyTo(items);
                return items;
            }
        }

        public string this[string propertyName]
        {
            get
            {
                // For the first entry whose property part matches exactly and case-sensitively,
                // returns the whole mapping string rather than just the field. Returns null when
                // nothing matches. For example, with "Id=CustomerId" stored, this["Id"] gives
                // "Id=CustomerId".
                foreach (string item in mMappingInfo)
                {
                    string[] maps = item.Split('=');
                    if (maps[0] == propertyName)
                        return item;
                }
                return null;
            }
        }

        public string this[int index]
        {
            get
            {
                // An index at or past the end gives null. A negative index reaches the List
                // indexer, which throws ArgumentOutOfRangeException.
                if (index < mMappingInfo.Count)
                    return mMappingInfo[index];
                else
                    return null;
            }
        }

        public static string GetProperty(string map)
        {
            string[] maps = map.Split('=');
            return maps[0];
        }
        public static string GetField(string map)
        {
            // For example, "Id=CustomerId" gives "CustomerId", and any text after a second equals
            // sign is dropped.
            string[] maps = map.Split('=');
            return maps[1];
        }
    }

    //static class used to provide the following query operations on data readers have column.
    public static class DataReaderExtensionMethods
    {
        public static bool HasColumn(this System.Data.SqlClient.SqlDataReader reader, string columnName)
        {
            // Searches the reader's schema table, where each row describes one result column,
            // comparing ColumnName using ordinal, case-sensitive string equality.
            return reader.GetSchemaTable().Rows.OfType<DataRow>().Any(row => Convert.ToString(row["ColumnName"]) == columnName);
        }
    }

    /// <summary>
    /// Marks a property to be filled from the named reader column by the attribute-based
    /// GetItemFromReader overload.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class DBFieldAttribute : Attribute
    {
        private string mFieldName;
        public DBFieldAttribute(string fieldName)
        {
            mFieldName = fieldName;
        }
        public string FieldName
        {
            get
            {
                return mFieldName;
            }
        }
    }

    public class DBHelper
    {

        /// <summary>
        /// Use this method only if the properties need to have a different name than the db field.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="rdr"></param>
        /// <param name="mappings"></param>
        /// <returns></returns>
        private static T GetItemFromReader<T>(IDataReader rdr, Mapper mappings) where T : class
        {
            Type itemType = typeof(T);
            // Activator.CreateInstance needs T to have a public parameterless constructor.
            T item = Activator.CreateInstance<T>();

            foreach (string mapping in mappings.MappingInformation)
            {
                string propertyName = Mapper.GetProperty(mapping);
                string fieldName = Mapper.GetField(mapping);

                // The property is found by its exact public name. A name with no matching property
                // gives null, and SetValue below then throws unless the column holds DBNull.
                PropertyInfo property = itemType.GetProperty(propertyName);
                // A DBNull value leaves the property at the default the new object already has.
                if (!Convert.IsDBNull(rdr[fieldName]))
                {
                    if (property.PropertyType == rdr[fieldName].GetType())
                    {
                        property.SetValue(item, rdr[fieldName], null);
                    }
                    else
                    {
                        property.SetValue(item, Convert.ChangeType((rdr[fieldName]), property.PropertyType), null);
                    }
                }
            }
            return item;
        }

        /// <summary>
        /// Applies the attribute based mapping to a object type
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="rdr"></param>
        /// <param name="item">The object to fill; a new one when null</param>
        /// <returns></returns>
        private static T GetItemFromReader<T>(IDataReader rdr, T item = null)
            where T : class
        {
            Type itemType = typeof(T);
            // Filling a passed-in object keeps any values already set on properties that lack the
            // attribute or whose columns hold DBNull.
            item = item ?? Activator.CreateInstance<T>();


            PropertyInfo[] props = itemType.GetProperties();


            foreach (PropertyInfo property in props)
            {
                // Only properties marked with DBFieldAttribute are touched, and all others keep
                // their current values.
                if (Attribute.IsDefined(property, typeof(DBFieldAttribute)))
                {
                    DBFieldAttribute dbfield = (DBFieldAttribute)Attribute.GetCustomAttribute(property, typeof(DBFieldAttribute));

                    if (!Convert.IsDBNull(rdr[dbfield.FieldName]))
                    {
                        if (property.PropertyType == rdr[dbfield.FieldName].GetType())
                        {
                            property.SetValue(item, rdr[dbfield.FieldName], null);
                        }
                        else
                        {
                            property.SetValue(item, Convert.ChangeType((rdr[dbfield.FieldName]), property.PropertyType), null);
                        }
                    }
                }
            }
            return item;
        }

        public static T ReadObject<T>(System.Data.IDbCommand command)
            where T : class
        {
            // Only the first row is read and the reader is disposed on return. When there are no
            // rows the result is null.
            using (IDataReader rdr = command.ExecuteReader())
                if (rdr.Read())
                    return GetItemFromReader<T>(rdr);
                else
                    return default(T);
        }
        public static T ReadObject<T>(IDbCommand command, T obj)
            where T : class
        {
            // When a row exists, the passed object is filled and returned, or a new one is created
            // if it is null. When there are no rows, null is returned and the passed object is
            // left unchanged.
            using (IDataReader rdr = command.ExecuteReader())
                if (rdr.Read())
                {
                    return GetItemFromReader<T>(rdr, obj);
                }
                else
                    return default(T);
        }



        public static T ReadObject<T>(System.Data.IDbCommand command, Mapper mappingInfo)
            where T : class
        {
            using (IDataReader rdr = command.ExecuteReader())
                if (rdr.Read())
                    return GetItemFromReader<T>(rdr, mappingInfo);
                else
                    return default(T);
        }
        public static List<T> ReadCollection<T>(IDbCommand command)
            where T : class
        {
            List<T> items = new List<T>();

            // One new object is created per row. An empty result set gives an empty list, never
            // null.
            using (IDataReader rdr = command.ExecuteReader())
                while (rdr.Read())
                {
                    T item = GetItemFromReader<T>(rdr);
                    items.Add(item);
                }
            return items;
        }
        public static List<T> ReadCollection<T>(IDbCommand command, Mapper mappingInfo)
            where T : class
        {
            List<T> items = new List<T>();

            using (IDataReader rdr = command.ExecuteReader())
                while (rdr.Read())
                {
                    T item = GetItemFromReader<T>(rdr, mappingInfo);
                    items.Add(item);
                }
            return items;
        }
    }
}
