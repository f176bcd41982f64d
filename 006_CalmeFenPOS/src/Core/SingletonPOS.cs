using CalmeFen.Interfaces;

namespace CalmeFen.POS.Core
{
    public abstract class SingletonPOS<T> where T : SingletonPOS<T>, new()
    {
        static T _instance;

        public SingletonPOS()
        {
            // Any construction replaces the shared instance, so calling new T() directly also
            // changes what Instance returns.
            _instance = (T)this;
        }

        /// <summary>
        /// Obtiene o establece la instancia de la clase SingletonPOS .
        /// </summary>
        public static T Instance
        {
            get
            {
                // Lazy creation without a lock: two threads arriving at once can each build an
                // instance, and the last one to be assigned wins.
                if (_instance == null)
                {
                    _instance = new T();
                }

                return _instance;
            }
        }

        /// <summary>
        /// Resetea la instancia del singleton. En los test se necesita tener una nueva instancia para cada test
        /// </summary>
        public static void ResetInstance()
        {
            _instance = null;
        }

        /// <summary>
        /// Permite setear una instancia de Mock Caja para poder probar
        /// </summary>
        /// <param name="instance">Instance.</param>
        public static void SetInstance(T instance)
        {
            _instance = instance;
        }


    }
}
