namespace DraraVan.Connectors
{
    /// <summary>
    /// The user state of one connection test: the credentials entered so far and how many login rounds were
    /// made with them.
    /// </summary>
    public class Authorization
    {
        public Authorization(string key)
        {
            Key = key;
            MaxAttempts = 3;
        }

        public string Key { get; }
        public int Attempts { get; set; }
        public int MaxAttempts { get; set; }
        public string Domain { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
