using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Elnerex.MindManager.Interop
{
    // Specifies available topic shapes.
    public enum MmStandardTopicShape
    {
        // No standard shape and no image.
        mmStandardTopicShapeNone = 1,
        // A line.
        mmStandardTopicShapeLine = 2,
        // A rectangle.
        mmStandardTopicShapeRectangle = 3,
        // Rounded rectangle.
        mmStandardTopicShapeRoundedRectangle = 4,
        // A hexagon.
        mmStandardTopicShapeHexagon = 5,
        // An octagon.
        mmStandardTopicShapeOctagon = 6,
        // A circle.
        mmStandardTopicShapeCircle = 7,
        // An oval.
        mmStandardTopicShapeOval = 8,
        // An image.
        mmStandardTopicShapeImage = 9,
        // A diamond.
        mmStandardTopicShapeDiamond = 10,
        // A capsule.
        mmStandardTopicShapeCapsule = 11,
        // A data shape.
        mmStandardTopicShapeData = 12,
        // A database shape.
        mmStandardTopicShapeDatabase = 13,
        // A predefined process shape.
        mmStandardTopicShapePredefinedProcess = 14,
        // A document shape.
        mmStandardTopicShapeDocument = 15,
        // This constant cannot be used with any versioned interface.
        MM_STANDARD_TOPIC_SHAPE_LOWER_ENUM = 1,
        // This constant cannot be used with any versioned interface.
        MM_STANDARD_TOPIC_SHAPE_UPPER_ENUM = 15
    }
}
