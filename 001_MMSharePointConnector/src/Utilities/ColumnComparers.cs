using System;
using System.Collections.Generic;
using O365Comm.Columns;

namespace MMSharePointConnector
{
    /// <summary>Field switches are the same when their internal names are.</summary>
    internal sealed class FieldSwitchNameComparer : IEqualityComparer<FieldSwitch>
    {
        public static FieldSwitchNameComparer Instance { get; } = new FieldSwitchNameComparer();

        public bool Equals(FieldSwitch x, FieldSwitch y)
        {
            return ReferenceEquals(x, y) || (x != null && y != null && x.SPName == y.SPName);
        }

        public int GetHashCode(FieldSwitch obj)
        {
            return obj?.SPName?.GetHashCode() ?? 0;
        }
    }

    /// <summary>Columns of several lists' schemas are the same when their internal names and types are.</summary>
    internal sealed class ColumnEqualityComparer : IEqualityComparer<BaseColumn>
    {
        public static ColumnEqualityComparer NameAndTypeComparer { get; } = new ColumnEqualityComparer();

        public bool Equals(BaseColumn x, BaseColumn y)
        {
            return ReferenceEquals(x, y) || (x != null && y != null && x.Name == y.Name && x.Type == y.Type);
        }

        public int GetHashCode(BaseColumn obj)
        {
            return obj == null ? 0 : HashCode.Combine(obj.Name, obj.Type);
        }
    }
}
