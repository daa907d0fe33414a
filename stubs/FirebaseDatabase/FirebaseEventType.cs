// Stand-in for Firebase.Database.Streaming.FirebaseEventType of the FirebaseDatabase.net package,
// which is not served here: the kind of change a subscription reports.
namespace Firebase.Database.Streaming
{
    public enum FirebaseEventType
    {
        InsertOrUpdate,
        Delete
    }
}
