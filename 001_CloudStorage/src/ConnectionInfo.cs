/*
 * Holds the server, database, user and password for a connection, each in its own TextBuffer. The
 * getters and setters pass values straight through to the matching buffer, and Reset clears all
 * four.
 */
using System;
using CloudStorage;

namespace CloudStorage
{
    internal sealed class ConnectionInfo
    {
        /// <summary>
        /// Each buffer is created once here and is afterwards only changed in place through Clear
        /// and Set, never replaced.
        /// </summary>
        private TextBuffer password = new TextBuffer();
        private TextBuffer server = new TextBuffer();
        private TextBuffer database = new TextBuffer();
        private TextBuffer user = new TextBuffer();

        public ConnectionInfo()
        {
            this.Reset();
        }

        /// <summary>
        /// Clears every buffer first, then stores the four given values.
        /// </summary>
        public ConnectionInfo(string serverName, string databaseName, string userName, string userPassword)
        {
            this.Reset();
            this.SetServer(serverName);
            this.SetDatabase(databaseName);
            this.SetUser(userName);
            this.SetPassword(userPassword);
        }

        public void Reset()
        {
            this.password.Clear();
            this.server.Clear();
            this.database.Clear();
            this.user.Clear();
        }

        public string GetPassword()
        {
            return this.password.GetText();
        }

        public void SetPassword(string value)
        {
            this.password.Set(value);
        }

        public string GetServer()
        {
            return this.server.GetText();
        }

        public void SetServer(string value)
        {
            this.server.Set(value);
        }

        public string GetDatabase()
        {
            return this.database.GetText();
        }

        public void SetDatabase(string value)
        {
            this.database.Set(value);
        }

        public string GetUser()
        {
            return this.user.GetText();
        }

        public void SetUser(string value)
        {
            this.user.Set(value);
        }

        /// <summary>
        /// MemberwiseClone copies the four buffer references rather than the buffers, so a clone
        /// and its source share the same TextBuffer objects. A Set or Reset on either one shows in
        /// both.
        /// </summary>
        public Object Clone()
        {
            return this.MemberwiseClone();
        }
    }
}
