// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.Runtime (AutoCAD managed API):
// wrapper base classes, the AutoCAD exception with its ErrorStatus, RXClass and ProgressMeter.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>Base of every managed wrapper; compares by the wrapped object.</summary>
    [Serializable]
    public class DisposableWrapper : IDisposable
    {
        [NonSerialized] private bool _disposed;
        public bool IsDisposed => _disposed;
        public bool AutoDelete { get; set; } = true;
        public IntPtr UnmanagedObject => IntPtr.Zero;
        public void Dispose() { if (!_disposed) { _disposed = true; DeleteUnmanagedObject(); } GC.SuppressFinalize(this); }
        protected virtual void DeleteUnmanagedObject() { }

        public static bool operator ==(DisposableWrapper a, DisposableWrapper b)
        {
            if (a is null) return b is null;
            if (b is null) return false;
            return a.Equals(b);
        }
        public static bool operator !=(DisposableWrapper a, DisposableWrapper b) => !(a == b);
        /// <summary>
        /// Equality here is by reference, and UnmanagedObject is always zero in this stub. AutoCAD
        /// compares the wrapped unmanaged pointers instead, so two wrappers of the same object are
        /// equal there.
        /// </summary>
        public override bool Equals(object obj) => ReferenceEquals(this, obj);
        public override int GetHashCode() => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(this);
    }

    [Serializable]
    public class RXObject : DisposableWrapper
    {
        public static RXClass GetClass(Type type) => RXClass.GetClass(type);
        public virtual RXClass GetRXClass() => RXClass.GetClass(GetType());
        public virtual object Clone() => MemberwiseClone();
    }

    [Serializable]
    public sealed class RXClass
    {
        private static readonly Dictionary<Type, RXClass> _classes = new Dictionary<Type, RXClass>();
        public Type Type { get; }
        private RXClass(Type t) { Type = t; }
        public static RXClass GetClass(Type type)
        {
            lock (_classes)
            {
                if (!_classes.TryGetValue(type, out var c)) { c = new RXClass(type); _classes[type] = c; }
                return c;
            }
        }
        public string Name => "AcDb" + Type.Name;
        public Type GetRuntimeType() => Type;
        /// <summary>
        /// The DXF name is just the upper-cased type name here. AutoCAD gives registered names that
        /// can differ from the type name, for example INSERT for BlockReference.
        /// </summary>
        public string DxfName => Type.Name.ToUpperInvariant();
        public string AppName => "ObjectDBX Classes";
        public RXClass MyParent => Type.BaseType == null ? null : GetClass(Type.BaseType);
        public bool IsDerivedFrom(RXClass other) => other != null && other.Type.IsAssignableFrom(Type);
        public override bool Equals(object obj) => obj is RXClass c && c.Type == Type;
        public override int GetHashCode() => Type.GetHashCode();
        public static bool operator ==(RXClass a, RXClass b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(RXClass a, RXClass b) => !(a == b);
        public override string ToString() => Name;
    }

    public enum ErrorStatus
    {
        OK = 0, NotImplementedYet, NotApplicable, InvalidInput, AmbiguousInput, AmbiguousOutput, OutOfMemory,
        BufferTooSmall, InvalidOpenState, EntityInInactiveLayout, HandleExists, NullHandle, BrokenHandle,
        UnknownHandle, HandleInUse, NullObjectPointer, NullObjectId, NullBlockName, ContainerNotEmpty,
        NullEntityPointer, IllegalEntityType, KeyNotFound, DuplicateKey, InvalidIndex, DuplicateIndex,
        AlreadyInDb, OutOfDisk, DeletedEntry, NegativeValueNotAllowed, InvalidExtents, InvalidAdsName,
        InvalidSymbolTableName, InvalidKey, WrongObjectType, WrongDatabase, ObjectToBeDeleted, InvalidDwgVersion,
        AnonymousEntry, IllegalReplacement, EndOfObject, EndOfFile, IsReading, IsWriting, NotOpenForRead,
        NotOpenForWrite, NotThatKindOfClass, InvalidBlockName, MissingDxfField, DuplicateDxfField, InvalidDxfCode,
        InvalidResBuf, BadDxfSequence, FilerError, VertexAfterFace, InvalidFaceVertexIndex, InvalidMeshVertexIndex,
        OtherObjectsBusy, MustFirstAddBlockToDb, CannotNestBlockDefs, DwgRecoveredOK, DwgNotRecoverable,
        DxfPartiallyRead, DxfReadAborted, DxbPartiallyRead, DwgCRCDoesNotMatch, DwgSentinelDoesNotMatch,
        DwgObjectImproperlyRead, NoInputFiler, DwgNeedsAFullSave, DxbReadAborted, FileLockedByACAD, FileAccessErr,
        FileSystemErr, FileInternalErr, FileTooManyOpen, FileNotFound, DwkLockFileFound, WasErased, PermanentlyErased,
        WasOpenForRead, WasOpenForWrite, WasOpenForUndo, WasNotifying, WasOpenForNotify, OnLockedLayer,
        MustOpenThruOwner, SubentitiesStillOpen, AtMaxReaders, IsWriteProtected, IsXRefObject, NotAnEntity,
        HadMultipleReaders, DuplicateRecordName, XRefDependent, SelfReference, MissingSymbolTable, MissingSymbolTableRec,
        WasNotOpenForWrite, CloseWasNotifying, CloseModifyAborted, ClosePartialFailure, CloseFailObjectDamaged,
        CannotBeErasedByCaller, CannotBeResurrected, WasNotErased, InsertAfter, FixedAllErrors, LeftErrorsUnfixed,
        UnrecoverableErrors, NoDatabase, XdataSizeExceeded, RegappIdNotFound, RepeatEntity, RecordNotInTable,
        IteratorDone, NullIterator, NotInBlock, OwnerNotInDatabase, OwnerNotOpenForRead, OwnerNotOpenForWrite,
        ExplodeBeforeTransform, CannotScaleNonUniformly, NotInDatabase, NotCurrentDatabase, IsAnEntity,
        CannotChangeActiveViewport, NotInPaperspace, CommandWasInProgress, GeneralModelingFailure, OutOfRange,
        NonCoplanarGeometry, DegenerateGeometry, InvalidAxis, PointNotOnEntity, SingularPoint, InvalidOffset,
        NonPlanarEntity, CannotExplodeEntity, StringTooLong, InvalidSymTableFlag, UndefinedLineType, InvalidTextStyle,
        TooFewLineTypeElements, TooManyLineTypeElements, ExcessiveItemCount, IgnoredLinetypeRedef, BadUCS,
        BadPaperspaceView, SomeInputDataLeftUnread, NoInternalSpace, InvalidDimStyle, InvalidLayer, UserBreak,
        UserAbort, BadDwgHeader, LockViolation, NotFromThisDocument, NoDocument, InvalidContext, InvalidPlotInfo,
        InvalidPlotArea, LayerGroupCodeMissing, FileAccessError
    }

    /// <summary>The exception the AutoCAD API throws.</summary>
    [Serializable]
    public class Exception : System.Exception
    {
        public ErrorStatus ErrorStatus { get; }
        public Exception() : base("eGeneral") { }
        public Exception(ErrorStatus status) : base("e" + status) { ErrorStatus = status; }
        /// <summary>The message is "e" and the status name, as AutoCAD gives it; the detail is kept in Data["Detail"].</summary>
        public Exception(ErrorStatus status, string detail) : base("e" + status) { ErrorStatus = status; Data["Detail"] = detail; }
        public Exception(string message) : base(message) { }
        public Exception(string message, System.Exception inner) : base(message, inner) { }
    }

    /// <summary>Status-bar progress meter; keeps only its counters.</summary>
    public class ProgressMeter : DisposableWrapper
    {
        public int Limit { get; private set; }
        public int Position { get; private set; }
        public string Caption { get; private set; }
        public void Start() { Position = 0; }
        public void Start(string displayString) { Caption = displayString; Position = 0; }
        public void SetLimit(int max) { Limit = max; }
        /// <summary>
        /// Only the counter moves here, and nothing appears on the status bar; in AutoCAD this
        /// advances the displayed meter.
        /// </summary>
        public void MeterProgress() { Position++; }
        /// <summary>
        /// This is empty here, whereas AutoCAD removes the meter from the status bar.
        /// </summary>
        public void Stop() { }
    }
}
