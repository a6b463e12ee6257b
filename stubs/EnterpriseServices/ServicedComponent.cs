// Stand-in for COM+ (System.EnterpriseServices), which Mono does not implement: the members that
// runmqdnm and a user's trigger class call. A component whose class asks for a transaction runs in
// a System.Transactions transaction that this stand-in starts and makes current when the component
// is made outside one; ContextUtil.SetComplete commits it and SetAbort rolls it back.
using System.Runtime.InteropServices;
using System.Transactions;

namespace System.EnterpriseServices
{
    public enum TransactionOption { Disabled, NotSupported, Supported, Required, RequiresNew }

    public enum TransactionVote { Commit, Abort }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class TransactionAttribute : Attribute
    {
        public TransactionAttribute() : this(TransactionOption.Required) { }

        public TransactionAttribute(TransactionOption val) { Value = val; }

        public TransactionOption Value { get; }
    }

    public abstract class ServicedComponent
    {
        protected ServicedComponent()
        {
            var attribute = (TransactionAttribute)Attribute.GetCustomAttribute(GetType(), typeof(TransactionAttribute));
            bool inActiveTransaction = Transaction.Current?.TransactionInformation.Status == TransactionStatus.Active;
            if (attribute != null && (attribute.Value == TransactionOption.RequiresNew
                || (attribute.Value == TransactionOption.Required && !inActiveTransaction)))
            {
                Transaction.Current = new CommittableTransaction();
            }
            Activate();
        }

        protected internal virtual void Activate() { }

        protected internal virtual void Deactivate() { }
    }

    public sealed class ContextUtil
    {
        private const int CONTEXT_E_ABORTED = unchecked((int)0x8004E002);

        [ThreadStatic] private static TransactionVote vote;

        private ContextUtil() { }

        public static TransactionVote MyTransactionVote
        {
            get => vote;
            set => vote = value;
        }

        [field: ThreadStatic]
        public static bool DeactivateOnReturn { get; set; }

        /// <summary>True while this thread's current transaction is active or was aborted and not yet ended.</summary>
        public static bool IsInTransaction => Transaction.Current is CommittableTransaction t
            && t.TransactionInformation.Status != TransactionStatus.Committed;

        public static Guid TransactionId => Transaction.Current?.TransactionInformation.DistributedIdentifier ?? Guid.Empty;

        /// <summary>Commits the current transaction; after an abort it ends it and throws CONTEXT_E_ABORTED.</summary>
        public static void SetComplete()
        {
            vote = TransactionVote.Commit;
            DeactivateOnReturn = true;
            if (Transaction.Current is CommittableTransaction transaction)
            {
                Transaction.Current = null;
                if (transaction.TransactionInformation.Status == TransactionStatus.Aborted)
                {
                    throw new COMException("The transaction has aborted.", CONTEXT_E_ABORTED);
                }
                transaction.Commit();
            }
        }

        /// <summary>Rolls the current transaction back; it stays current until SetComplete ends it.</summary>
        public static void SetAbort()
        {
            vote = TransactionVote.Abort;
            DeactivateOnReturn = true;
            if (Transaction.Current is CommittableTransaction transaction && transaction.TransactionInformation.Status == TransactionStatus.Active)
            {
                transaction.Rollback();
            }
        }
    }
}
