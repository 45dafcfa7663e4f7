/*
 * Declares a queue of AsyncResult items, a runner, a thread check, and a getter and setter for an
 * idle callback.
 */
using static DotNetKit.Synchronize;

namespace DotNetKit
{
    public interface ISynchronizeContext
    {
        void ContextEnqueue(AsyncResult ar);
        IdleCall GetContextIdleCallbackHandler();
        void ContextRun();
        bool ContextRunningInSynchronizationThread();
        void SetContextIdleCallbackHandler(IdleCall callback);
    }

    
}
