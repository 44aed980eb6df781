/*
 * A particle that records its owning field and its slot there, so whichever field holds it can
 * reset it through the owner. MovedThisTurn marks a particle already advanced in the current step.
 */
using Utility.Core;

namespace ParticleTracking.ParticleFields
{
    public class VisitingParticle : Particle
    {
        public ConnectableTracerField OwnerField;
        public int OwnerFieldParticleIndex;
        public bool MovedThisTurn;

        public VisitingParticle(Point2D position, ConnectableTracerField ownerField, int ownerFieldParticleIndex)
            : base(position)
        {
            OwnerField = ownerField;
            OwnerFieldParticleIndex = ownerFieldParticleIndex;
            MovedThisTurn = false;
        }

        public VisitingParticle(int age, Point2D position, ConnectableTracerField ownerField, int ownerFieldArrayIndex)
            : base(age, position)
        {
            OwnerField = ownerField;
            OwnerFieldParticleIndex = ownerFieldArrayIndex;
            MovedThisTurn = false;
        }
    }
}
