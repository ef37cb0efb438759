/*
 * Describes one column, with every value fixed at construction. SqlType turns its DbType into the
 * SQL type text that DataManager's CreateTable and AddColumnToTable write into their statements.
 */
using System;
using System.Data;

namespace OBRIVIA.Data
{
    /// <summary>A column of a table (one to add, or an object's key field): its name, table, type and size; a property of its object.</summary>
    public class FieldSettings : Objects.Settings.ObjectProperty
    {
        public DataManager DataManager { get; }
        public string FieldName { get; }
        public string Schema { get; }
        public bool IsPrimaryKey { get; }
        public bool IsIdentity { get; }
        public bool AllowNull { get; }
        public Type Type { get; }
        public bool IsUnique { get; }
        /// <summary>The length of a text column; -1 for no limit.</summary>
        public int Length { get; }
        public bool IsComputed { get; }
        public DbType DbType { get; }
        public int Precision { get; }
        public int Scale { get; }
        /// <summary>
        /// These four read-only aliases return the same values as IsIdentity, IsComputed,
        /// IsPrimaryKey and DbType.
        /// </summary>
        public bool Identity => IsIdentity;
        public bool Calculated => IsComputed;
        public bool Key => IsPrimaryKey;
        public DbType DataTypeSQL => DbType;

        public FieldSettings(DataManager dataManager, string fieldName, string schema, bool isPrimaryKey, bool isIdentity, bool allowNull, Type type, bool isUnique, string tableName, int length, bool isComputed, DbType dbType, int precision = 18, int scale = 0)
        {
            DataManager = dataManager;
            // The inherited Name gets the same field name as FieldName.
            Name = fieldName;
            FieldName = fieldName;
            Schema = schema;
            IsPrimaryKey = isPrimaryKey;
            IsIdentity = isIdentity;
            AllowNull = allowNull;
            Type = type;
            IsUnique = isUnique;
            TableName = tableName;
            Length = length;
            IsComputed = isComputed;
            DbType = dbType;
            Precision = precision;
            Scale = scale;
        }

        /// <summary>The column's SQL type.</summary>
        public string SqlType()
        {
            switch (DbType)
            {
                // A length of 0 or less gives unbounded text. For example, 50 gives "varchar(50)"
                // and -1 gives "text".
                case DbType.String: return Length > 0 ? "varchar(" + Length + ")" : "text";
                case DbType.Int32: return "int";
                // With the default precision 18 and scale 0, this gives "decimal(18,0)".
                case DbType.Decimal: return "decimal(" + Precision + "," + Scale + ")";
                case DbType.Boolean: return "boolean";
                case DbType.Date: return "date";
                // Any other DbType, such as Int64 or Guid, also falls through to "timestamp".
                default: return "timestamp";
            }
        }
    }
}
