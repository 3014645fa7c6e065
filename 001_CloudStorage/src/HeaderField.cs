namespace CloudStorage
{
    internal sealed class HeaderField : CloneableBase
    {
        private string name;
        private string value;
        private bool enabled;

        public HeaderField() : this("", "", true)
        {
        }

        public HeaderField(string fieldName, string fieldValue) : this(fieldName, fieldValue, true)
        {
        }

        public HeaderField(string fieldName, string fieldValue, bool isEnabled)
        {
            name = fieldName;
            this.value = fieldValue;
            enabled = isEnabled;
        }

        public string GetName()
        {
            return name;
        }

        public string GetValue()
        {
            return this.value;
        }

        /// <summary>The name (HPACK tables and frames).</summary>
        public string b()
        {
            return name;
        }

        /// <summary>The value (HPACK tables and frames).</summary>
        public string n()
        {
            return value;
        }

        public bool IsEnabled()
        {
            return enabled;
        }

        public void SetName(string newName)
        {
            name = newName;
        }

        public void SetValue(string newValue)
        {
            this.value = newValue;
        }

        /// <summary>
        /// MemberwiseClone copies the three fields. Since strings are immutable, the clone can be
        /// changed without affecting the original.
        /// </summary>
        public override object Clone()
        {
            return base.MemberwiseClone();
        }
    }
}
