namespace Legacy.WPF
{
    /// <summary>
    /// One lazily made instance of T per process.
    /// </summary>
    public abstract class SingletonBase<T> where T : class, new()
    {
        private static T _instance;

        public static T Instance => _instance ??= new T();
    }
}
