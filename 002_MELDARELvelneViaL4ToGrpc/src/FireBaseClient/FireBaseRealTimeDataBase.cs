/*
 * The program's client of its Firebase project: sign-in, the Realtime Database reads, writes and
 * subscriptions, and the callable functions that hand out and release Core endpoints.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Firebase.Database.Streaming;

namespace FireBaseClient
{
    public class FireBaseRealTimeDataBase : IDisposable
    {
        public bool Logged { get; private set; }
        public string UserUid { get; private set; }
        public string SelectedUserUid { get; set; }
        public List<UserAuth> UserAuthEntriesByAuthUser { get; private set; }

        public Task<bool> LoginAsyncUser(string email, string password) => throw new NotImplementedException();
        public Task<UserProfile> GetUserProfile() => throw new NotImplementedException();
        public Task<User> GetUserByUidAsync(string uid) => throw new NotImplementedException();
        public Task<string> GetDefaultUserUidAsync() => throw new NotImplementedException();
        public Task<bool> UpdateDefaultUserUidAsync(string uid, string parentUid) => throw new NotImplementedException();
        public Task<List<System>> GetSystemsAsync() => throw new NotImplementedException();
        public Task<SystemState> GetSystemStateAsync(string systemUid) => throw new NotImplementedException();
        public Task<List<Partner>> GetPartnersAsync() => throw new NotImplementedException();
        public Task<HeartBeatConfig> GetHeartBeatConfig() => throw new NotImplementedException();
        public Task<GrpcRetryPolicy> GetGrpcRetryPolicy() => throw new NotImplementedException();
        public Task<EndPointResponse> getEndPoint(string coreId) => throw new NotImplementedException();
        public Task<bool> releaseEndPoint(string coreId, string sessionToken) => throw new NotImplementedException();
        public Task<bool> SubscribeToUserSystems(Action<string, System, FirebaseEventType> callback) => throw new NotImplementedException();
        public void UnsubscribeToUserSystems() => throw new NotImplementedException();
        public Task<bool> SubscribeToUserSystemsStateAll(Action<string, string, object, FirebaseEventType> callback) => throw new NotImplementedException();
        public void UnsubscribeToUserSystemsStateAll() => throw new NotImplementedException();
        public bool SubscribeToUserSystemState(string systemUid, Action<string, string, object, FirebaseEventType> callback) => throw new NotImplementedException();
        public void UnsubscribeToUserSystemState(string systemUid) => throw new NotImplementedException();
        public bool SubscriptionToHeartBeatConfig(Action<string, object, FirebaseEventType> callback) => throw new NotImplementedException();
        public void UnsubcriptionToHeartBeatConfig() => throw new NotImplementedException();

        public void Dispose()
        {
        }
    }
}
