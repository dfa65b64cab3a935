using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.ApacheHive
{
    /// <summary>
    /// Represents a collection of parameters relevant to a <see cref="ApacheHiveCommand"/>
    /// as well as their respective mappings to columns in a <see cref="ApacheHiveParameterCollection"/>.
    /// </summary>
    public class ApacheHiveParameterCollection : Licensing.DbParameterCollectionBase
    {
        /// <summary>
        /// Parameters are keyed by ParameterName, so two parameters with the same name cannot both
        /// be added; the second Add throws.
        /// </summary>
        private sealed class MyCollection : KeyedCollection<string, ApacheHiveParameter>
        {
            protected override string GetKeyForItem(ApacheHiveParameter item)
            {
                // A null name is passed to the keyed collection as a null key.
                return item.ParameterName;
            }
        }
        private KeyedCollection<string, ApacheHiveParameter> _parameters = new MyCollection();

        public override int Count
        {
            get { return _parameters.Count; }
        }

        public override bool IsFixedSize
        {
            get { return false; }
        }

        public override bool IsReadOnly
        {
            get { return false; }
        }

        public override bool IsSynchronized
        {
            get { return false; }
        }

        public override object SyncRoot
        {
            // No synchronization object is offered; callers must lock on something of their own.
            get { return null; }
        }

        public new ApacheHiveParameter this[string name]
        {
            get { return (ApacheHiveParameter)GetParameter(name); }
            set { SetParameter(name, value); }
        }

        public new ApacheHiveParameter this[int index]
        {
            get { return (ApacheHiveParameter)GetParameter(index); }
            set { SetParameter(index, value); }
        }

        /// <summary>
        /// Anything that is not an ApacheHiveParameter throws InvalidCastException. The returned
        /// index assumes the item was appended at the end.
        /// </summary>
        public override int Add(object apachehiveParameter)
        {
            ApacheHiveParameter value = (ApacheHiveParameter)apachehiveParameter;
            _parameters.Add(value);
            return Count - 1;
        }

        /// <summary>
        /// Adds a <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/> given the specified parameter name.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, (object)null);
            Add(param);
            return param;
        }

        /// <summary>
        /// Adds the specified <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/> given a
        /// parameter name and a source column.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <param name="sourceColumn">sourceColumn.</param>
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name, string sourceColumn)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, DbType.Object, sourceColumn);
            Add(param);
            return param;
        }

        /// <summary>
        /// Adds the specified <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/> given a
        /// parameter name and a value.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <param name="value">Value used to create type</param>         
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name, object value)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, value);
            Add(param);
            return param;
        }
        /// <summary>
        /// Adds a <see cref="ApacheHiveParameter"/> with the specified 
        /// <paramref name="name"/> and <paramref name="value"/> to the 
        /// <see cref="ApacheHiveParameterCollection"/>.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public ApacheHiveParameter AddWithValue(string name, object value)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, value);
            Add(param);
            return param;
        }

        /// <summary>
        /// Adds the specified <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/> given a
        /// parameter name and a <see cref="DbType"/>.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>         
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name, DbType dbType)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, dbType);
            Add(param);
            return param;
        }

        /// <summary>
        /// Adds the specified <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/>, using the
        /// parameter name, <see cref="DbType"/>, and column length.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        /// <param name="size">The length of the column.</param>
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name, DbType dbType, int size)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, dbType, size);
            Add(param);
            return param;
        }

        /// <summary>
        /// Adds the specified <see cref="ApacheHiveParameter"/> to the <see cref="ApacheHiveParameterCollection"/>, using the
        /// parameter name, <see cref="DbType"/>, column length, and the source column name.
        /// </summary>
        /// <param name="name">The name of the parameter.</param>
        /// <param name="dbType">One of the <see cref="DbType"/> values.</param>
        /// <param name="size">The length of the column.</param>
        /// <param name="sourceColumn">The name of the source column (<see cref="DbParameter.SourceColumn"/>).</param>
        /// <returns>The newly added <see cref="ApacheHiveParameter"/> object.</returns>
        public ApacheHiveParameter Add(string name, DbType dbType, int size, string sourceColumn)
        {
            ApacheHiveParameter param = new ApacheHiveParameter(name, dbType, size, sourceColumn);
            Add(param);
            return param;
        }

        /// <summary>
        /// Every element must be an ApacheHiveParameter. A failure partway leaves the earlier
        /// elements already added.
        /// </summary>
        public override void AddRange(Array values)
        {
            foreach (ApacheHiveParameter param in values)
                _parameters.Add(param);
        }

        public override void Clear()
        {
            _parameters.Clear();
        }

        public override bool Contains(string value)
        {
            return _parameters.Contains(value);
        }

        /// <summary>
        /// Matches by reference only; an equal but distinct parameter is not found.
        /// </summary>
        public override bool Contains(object value)
        {
            foreach (object parameter in _parameters)
            {
                if (value == parameter)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Copies to array starting at index; the loop bound uses index + array.Length, and an
        /// array that is too short makes SetValue throw.
        /// </summary>
        public override void CopyTo(Array array, int index)
        {
            for (int i = 0; i < Count && i < index + array.Length; i++)
            {
                array.SetValue(this[i], i + index);
            }
        }

        public override IEnumerator GetEnumerator()
        {
            return _parameters.GetEnumerator();
        }

        protected override DbParameter GetParameter(string parameterName)
        {
            return _parameters[parameterName];
        }

        protected override DbParameter GetParameter(int index)
        {
            return _parameters[index];
        }

        /// <summary>
        /// Exact, case-sensitive comparison; -1 when no parameter has that name.
        /// </summary>
        public override int IndexOf(string parameterName)
        {
            for (int i = 0; i < Count; i++)
            {
                if (_parameters[i].ParameterName == parameterName)
                {
                    return i;
                }
            }
            return -1;
        }

        public override int IndexOf(object value)
        {
            return _parameters.IndexOf((ApacheHiveParameter)value);
        }

        /// <summary>
        /// Inserts a ApacheHiveParameter into the <see cref="ApacheHiveParameterCollection"/> at 
        /// the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which to insert.</param>
        /// <param name="value">The parameter to be inserted.</param>
        public override void Insert(int index, object value)
        {
            _parameters.Insert(index, (ApacheHiveParameter)value);
        }

        public override void Remove(object value)
        {
            _parameters.Remove((ApacheHiveParameter)value);
        }

        /// <summary>
        /// An unknown name gives index -1, and RemoveAt then throws ArgumentOutOfRangeException.
        /// </summary>
        public override void RemoveAt(string parameterName)
        {
            _parameters.RemoveAt(IndexOf(parameterName));
        }

        public override void RemoveAt(int index)
        {
            _parameters.RemoveAt(index);
        }

        /// <summary>
        /// An existing parameter with that name is removed and the new one goes in at its position.
        /// For an unknown name the index stays -1 and Insert throws.
        /// </summary>
        protected override void SetParameter(string parameterName, DbParameter value)
        {
            int index = IndexOf(parameterName);
            if (index >= 0)
            {
                _parameters.RemoveAt(index);
            }
            Insert(index, value);
        }

        /// <summary>
        /// Replaces by position; a name that duplicates another entry throws from the keyed
        /// collection.
        /// </summary>
        protected override void SetParameter(int index, DbParameter value)
        {
            _parameters[index] = (ApacheHiveParameter)value;
        }
    }
}
