/*
 * Collects callbacks during deserialization and runs them once it is complete. AddToContext
 * registers an object only when the streaming context's Context is a FinishDeserialization;
 * otherwise the call does nothing. DeserializationDone calls each object in registration order
 * with the data array stored beside it.
 */
using System.Runtime.Serialization;

namespace RalveLin;

public class FinishDeserialization
{
    /// <summary>
    /// These two lists stay in step through Add: objectsData[i] is the argument passed to
    /// objectsToCall[i].
    /// </summary>
    private System.Collections.Generic.List<IFinishDeserialization> objectsToCall;
    private System.Collections.Generic.List<object[]> objectsData;

    /// <summary>コンストラクタ</summary>
    public FinishDeserialization()
    {
        objectsToCall = new System.Collections.Generic.List<IFinishDeserialization>();
        objectsData = new System.Collections.Generic.List<object[]>();
    }

    /// <summary>Addするメソッド</summary>
    /// <param name="toAdd">追加するコールバック付で扱うオブジェク</param>
    /// <param name="data">追加するデータ</param>
    public void Add(IFinishDeserialization toAdd, params object[] data)
    {
        objectsToCall.Add(toAdd);
        objectsData.Add(data);
    }
    /// <summary>デシリアライズの時にContextに追加するメソッド</summary>
    /// <param name="context">ストリームのコンテキスト</param>
    /// <param name="ToAdd">追加するオブジェクト</param>
    /// <param name="data">追加する引数</param>
    public static void AddToContext(StreamingContext context, IFinishDeserialization ToAdd, params object[] data)
    {
        if (context.Context is FinishDeserialization fd)
        {
            fd.Add(ToAdd, data);
        }
    }

    /// <summary>デシリアライズが終わったらコールするメソッド</summary>
    public void DeserializationDone()
    {
        // Count is checked on every pass, so callbacks added while the loop runs are called too.
        for (int i = 0; i < objectsToCall.Count; i++)
        {
            objectsToCall[i].DeserializationDone(objectsData[i]);
        }
    }
}
