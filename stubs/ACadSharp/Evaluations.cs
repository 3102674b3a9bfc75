// Stands in for ACadSharp.Objects.Evaluations (ACadSharp is not served here): the evaluation graph of a
// dynamic block, its nodes and edges, the expressions (parameters, actions, grips) and their value sets.
using System.Collections.Generic;

namespace ACadSharp.Objects.Evaluations
{
    /// <summary>
    /// The graph of the parameters, grips and actions of a dynamic block: nodes (one per expression)
    /// and the edges between them.
    /// </summary>
    public class EvaluationGraph : NonGraphicalObject
    {
        /// <summary>
        /// A node of the graph: an expression and the indexes of its first/last input and output edges.
        /// </summary>
        public class Node
        {
            public int Index { get; set; }
            public EvaluationExpression Expression { get; set; }
            /// <summary>First input edge index, -1 if none.</summary>
            public int Data1 { get; set; } = -1;
            /// <summary>Last input edge index, -1 if none.</summary>
            public int Data2 { get; set; } = -1;
            /// <summary>First output edge index, -1 if none.</summary>
            public int Data3 { get; set; } = -1;
            /// <summary>Last output edge index, -1 if none.</summary>
            public int Data4 { get; set; } = -1;
        }

        /// <summary>
        /// An edge of the graph from one node to another, with the links to the neighbouring edges.
        /// </summary>
        public class Edge
        {
            public int Index { get; set; }
            public int FromNodeIndex { get; set; }
            public int ToNodeIndex { get; set; }
            public int TrackedCount { get; set; }
            public int Data1 { get; set; } = -1;
            public int Data2 { get; set; } = -1;
            public int Data3 { get; set; } = -1;
            public int Data4 { get; set; } = -1;
            public int Data5 { get; set; } = -1;
        }

        public override string ObjectName
        {
            get { return "ACAD_EVALUATION_GRAPH"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbEvalGraph"; }
        }
        public List<Node> Nodes { get; } = new List<Node>();
        public List<Edge> Edges { get; } = new List<Edge>();
    }

    /// <summary>
    /// An expression of an evaluation graph (a parameter, grip or action of a dynamic block).
    /// </summary>
    public abstract class EvaluationExpression : NonGraphicalObject
    {
        /// <summary>The id of the expression in its graph.</summary>
        public int Id { get; set; }
    }

    /// <summary>
    /// The rotation action of a dynamic block.
    /// </summary>
    public class BlockRotationAction : EvaluationExpression
    {
        public override string ObjectName
        {
            get { return "BLOCKROTATEACTION"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbBlockRotationAction"; }
        }
    }

    /// <summary>
    /// A connection of an action to a value of another expression: the expression id and the value name.
    /// </summary>
    public class EvalConnection
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// The kind of values a parameter accepts.
    /// </summary>
    public enum ParameterValueSetType
    {
        None = 0,
        Increment = 1,
        List = 2
    }

    /// <summary>
    /// The values a parameter accepts: a range with an increment, or a list of allowed values.
    /// </summary>
    public class ParameterValueSet
    {
        public ParameterValueSetType Type { get; set; }
        public double Minimum { get; set; }
        public double Maximum { get; set; }
        public double Increment { get; set; }
        public List<double> AllowedValues { get; } = new List<double>();
    }
}
