/*
 * Steps a set of tracer fields together. Fields are kept in ascending key order of the SortedList,
 * and AdjacencyList[i] lists the fields that field i may hand particles to. A total particle
 * budget is split among the fields either evenly or from a base area divisor with a cap.
 * UpdateAllFields reclaims returning particles and clears visitor flags in every field, then moves
 * the fields in order. If any field grows its pool, the whole split is redone and the fields after
 * it skip that step.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ParticleTracking.ParticleFields
{
    public class InterconnectedTracerField
    {
        public List<ConnectableTracerField> TracerFields { get; private set; }
        public List<List<ConnectableTracerField>> AdjacencyList { get; private set; }
        /// <summary>
        /// Concatenates each field's own view of owned and visiting particles.
        /// </summary>
        public List<Particle> Particles
        {
            get
            {
                List<Particle> res = new List<Particle>();
                if (TracerFields != null)
                {
                    for (int i = 0; i < TracerFields.Count; i++)
                    {
                        res.AddRange(TracerFields[i].Particles);
                    }
                }

                return res;
            }
        }
        public int MaxNumParticles { get; private set; }
        /// <summary>
        /// Total owned particles after the last distribution.
        /// </summary>
        public int NumParticles { get; private set; }

        public int BaseAreaDivisor { get; private set; }

        public InterconnectedTracerField(SortedList<float, ConnectableTracerField> tracerFields, List<List<ConnectableTracerField>> adjacencyList,
            int maxNumParticles, int baseAreaDivisor)
        {
            // Matching counts are required because AdjacencyList[i] is paired with TracerFields[i]
            // by index.
            if (tracerFields.Count != adjacencyList.Count)
            {
                throw new ArgumentException("Adjacency list must have the same number of values as tracerFields");
            }

            TracerFields = tracerFields.Values.ToList();
            MaxNumParticles = maxNumParticles;

            BaseAreaDivisor = baseAreaDivisor;

            // Distribution does not read AdjacencyList, so it can run before that list is
            // assigned.
            DistributeParticlesToFields();

            AdjacencyList = adjacencyList;
        }

        public InterconnectedTracerField(SortedList<float, ConnectableTracerField> tracerFields, List<List<ConnectableTracerField>> adjacencyList,
            int maxNumParticles)
        {
            if (tracerFields.Count != adjacencyList.Count)
            {
                throw new ArgumentException("Adjacency list must have the same number of values as tracerFields");
            }

            TracerFields = tracerFields.Values.ToList();
            MaxNumParticles = maxNumParticles;

            // This constructor leaves BaseAreaDivisor at 0 and splits the budget evenly.
            NumParticles = DistributeParticlesEvenly(0, 0);

            AdjacencyList = adjacencyList;
        }

        /// <summary>
        /// With a base divisor, each field in order is reset to its base count while a running
        /// total is kept. When the total first passes the cap, the fields from i/2 up to i-1 are
        /// recounted with the divisor times 1.33, about 25% fewer particles. The budget left over
        /// is then split evenly over fields i to the end. If the cap is never passed, the total is
        /// the plain sum.
        /// </summary>
        private void DistributeParticlesToFields()
        {
            int curParticleCount = 0;
            if (BaseAreaDivisor == 0)
            {
                curParticleCount = DistributeParticlesEvenly(0, 0);
            }
            else
            {
                //reset particle lists
                for (int i = 0; i < TracerFields.Count; i++)
                {
                    TracerFields[i].ResetParticleListToInitialCount(BaseAreaDivisor);
                    int prevParticleCount = curParticleCount;
                    curParticleCount += TracerFields[i].ParticlesThisFieldOwns.Count;

                    //once we reach the particle cap, get rid of the excess in lower fields
                    //and distribute remaining particles evenly
                    if (curParticleCount > MaxNumParticles)
                    {
                        curParticleCount = prevParticleCount;
                        //lower the count for lower fields
                        for (int j = i / 2; j < i; j++)
                        {
                            int prevCount = TracerFields[j].ParticlesThisFieldOwns.Count;
                            TracerFields[j].SetParticleListCountUsingArea(BaseAreaDivisor * 1.33f);
                            curParticleCount -= prevCount - TracerFields[j].ParticlesThisFieldOwns.Count;
                        }
                        curParticleCount = DistributeParticlesEvenly(curParticleCount, i);
                        break;
                    }
                }
            }
            NumParticles = curParticleCount;
        }

        private int DistributeParticlesEvenly(int currentParticleCount, int tracerFieldArrayStartIdx)
        {
            // Integer share of the remaining budget; an empty field list divides by zero and
            // throws. A share of 0 gives an infinite divisor and zero particles.
            int numPartsEach = (MaxNumParticles - currentParticleCount) / (TracerFields.Count - tracerFieldArrayStartIdx);
            for (int i = tracerFieldArrayStartIdx; i < TracerFields.Count; i++)
            {
                // The resulting count is share * validPortion / multiplier, so a field gets
                // exactly the share only with multiplier 1 and every cell valid; share 300,
                // multiplier 2 and 50% valid cells give 75.
                double tempAreaDivisor = TracerFields[i].Area / numPartsEach;
                TracerFields[i].SetParticleListCountUsingArea(tempAreaDivisor);
                currentParticleCount += TracerFields[i].ParticlesThisFieldOwns.Count;
            }
            return currentParticleCount;
        }

        /// <summary>
        /// The first loop runs over every field before any moves, so all reclaims and flag resets
        /// finish before particles cross fields this step.
        /// </summary>
        public void UpdateAllFields(float timeStep, int particleLifeTime, float viewerZ)
        {
            foreach (ConnectableTracerField field in TracerFields)
            {
                field.CheckIfOwnParticlesAreVisiting();

                foreach (VisitingParticle vp in field.VisitingParticles)
                {
                    vp.MovedThisTurn = false;
                }
            }

            for (int i = 0; i < TracerFields.Count; i++)
            {
                if (TracerFields[i].MoveParticlesAndUpdateField(AdjacencyList[i], timeStep, particleLifeTime, viewerZ))
                {
                    // A grown pool triggers a full redistribution, and the remaining fields do not
                    // move on this call.
                    DistributeParticlesToFields();
                    return;
                }
            }
        }
    }
}
