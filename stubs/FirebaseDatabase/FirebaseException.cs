// Stand-in for Firebase.Database.FirebaseException of the FirebaseDatabase.net package, which is
// not served here: the error a refused or failed Firebase request surfaces as.
using System;

namespace Firebase.Database
{
    public class FirebaseException : Exception
    {
        public FirebaseException(string message, Exception innerException = null) : base(message, innerException)
        {
        }
    }
}
