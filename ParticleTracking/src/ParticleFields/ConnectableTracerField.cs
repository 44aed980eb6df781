/*
 * Keeps a pool of particles on one velocity grid and hands particles that leave it to neighbouring
 * fields, which hold them as visitors. The pool size comes from Area divided by AreaDivisor times
 * a multiplier based on viewer height above Elevation, scaled by the fraction of valid cells. Each
 * step, MoveParticlesAndUpdateField may first resize the pool (returning true when it grew), then
 * advances owned particles, then visitors, trying an RK2 step, then an Euler step, then a
 * neighbour lookup through world coordinates. An owned particle away in another field is tracked
 * by its slot index in OwnParticlesCurrentlyVisiting and skipped; CheckIfOwnParticlesAreVisiting
 * reclaims those that have come back.
 */
using Utility.Core;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace ParticleTracking.ParticleFields
{
    public class ConnectableTracerField : TracerField
    {
        /// <summary>
        /// Sentinel that GetVelocity returns when a point's cell lies outside the grid; a handoff
        /// that reads it resets the particle.
        /// </summary>
        public static readonly Vector2D OutOfBoundsVelocity = new Vector2D(float.MinValue, float.MinValue);
        /// <summary>
        /// Starting value of the divisor field below; both constructors overwrite it.
        /// </summary>
        public static readonly double DefaultAreaDivisor = 12500;

        /// <summary>
        /// Raw multiplier from viewer height; may be 0, which the property reports as 1.
        /// </summary>
        private int _areaDivisorMultiplier;

        public double CellSize { get; private set; }

        public float Elevation { get; set; }

        private double _areaDivisor = DefaultAreaDivisor;

        /// <summary>
        /// Owned particles that are not away in another field, followed by the visitors held here,
        /// so a particle that is away is listed only by the field holding it. The casts hold
        /// because AddNewParticles adds only VisitingParticle instances.
        /// </summary>
        public List<VisitingParticle> Particles
        {
            get
            {
                List<VisitingParticle> res = new List<VisitingParticle>();

                for (int i = 0; i < ParticlesThisFieldOwns.Count; i++) // add ones this field owns that are not visiting another field
                {
                    if (!OwnParticlesCurrentlyVisiting.ContainsKey(i))
                    {
                        res.Add(ParticlesThisFieldOwns[i] as VisitingParticle);
                    }
                }

                res.AddRange(VisitingParticles);
                return res;
            }
        }

        /// <summary>
        /// Uses the base class particle list. A particle's index here is its identity
        /// (OwnerFieldParticleIndex and the keys of OwnParticlesCurrentlyVisiting), so the list is
        /// only grown or trimmed at the end.
        /// </summary>
        internal List<Particle> ParticlesThisFieldOwns
        {
            get { return _particles; }
            private set { _particles = value; }
        }

        public double Area { get; private set; }
        /// <summary>
        /// Particles in this grid's coordinates that another field owns, or that this field owns
        /// until CheckIfOwnParticlesAreVisiting reclaims them.
        /// </summary>
        internal List<VisitingParticle> VisitingParticles { get; private set; }
        /// <summary>
        /// Keys are slot indexes into ParticlesThisFieldOwns for own particles now held by another
        /// field.
        /// </summary>
        internal Dictionary<int, VisitingParticle> OwnParticlesCurrentlyVisiting { get; private set; } = new Dictionary<int, VisitingParticle>();

        /// <summary>
        /// Reports 1 in place of a stored 0, so the count formula never multiplies the divisor by
        /// zero; a viewer 2000 above the field gives (int)(2 * 0.4) = 0 and so 1.
        /// </summary>
        public int AreaDivisorMultiplier
        {
            get
            {
                if (_areaDivisorMultiplier != 0) return _areaDivisorMultiplier;
                else return 1;
            }
            private set { _areaDivisorMultiplier = value; }
        }

        public double AreaDivisor
        {
            get
            {
                return _areaDivisor;
            }
            private set
            {
                _areaDivisor = value;
            }
        }

        /// <summary>
        /// Elevation is set before the multiplier is computed, and AreaDivisor before
        /// GenerateParticleList uses both.
        /// </summary>
        public ConnectableTracerField(int pxWidth, int pxHeight, BoundingBox viewWindow, IStaticVelocityField field, float timestep, float elevation,
            float viewerElevation, double area, double cellSize, double areaDivisor, int particleLifeTime = 300)
            : base(pxWidth, pxHeight, viewWindow, field, timestep, false)
        {
            VisitingParticles = new List<VisitingParticle>();

            Area = area;
            Elevation = elevation;
            
            SetCorrectAreaDivisorMultiplier(viewerElevation);
            AreaDivisor = areaDivisor;
            GenerateParticleList();
            ParticleLifetime = particleLifeTime;
            CellSize = cellSize;
        }

        /// <summary>
        /// Takes areaDivisor before cellSize, the reverse of the other constructor's parameter
        /// order, so callers must match positions.
        /// </summary>
        public ConnectableTracerField(int pxWidth, int pxHeight, BoundingBox viewWindow, Vector2D[,] field, float timestep, float elevation,
            float viewerElevation, double area, double areaDivisor, double cellSize, int particleLifeTime = 300)
            : base(pxWidth, pxHeight, viewWindow, field, timestep, false)
        {
            VisitingParticles = new List<VisitingParticle>();

            Area = area;
            Elevation = elevation;

            SetCorrectAreaDivisorMultiplier(viewerElevation);
            AreaDivisor = areaDivisor;
            GenerateParticleList();
            ParticleLifetime = particleLifeTime;
            CellSize = cellSize;
        }

        /// <summary>
        /// Counts height above the field in steps of 2500, truncated: 10000 gives 4 and 3000 gives
        /// (int)1.2 = 1. A viewer below the field gives a negative value, clamped to 0.
        /// </summary>
        private void SetCorrectAreaDivisorMultiplier(float viewerElevation)
        {
            float aglElevation = viewerElevation - Elevation;
            AreaDivisorMultiplier = (int)(2 * (aglElevation / 5000));

            if (AreaDivisorMultiplier < 0) AreaDivisorMultiplier = 0;
        }

        /// <summary>
        /// Walks backwards so RemoveAt does not shift the entries still to be checked. Clearing the
        /// slot from OwnParticlesCurrentlyVisiting lets process() move the particle as an owned one
        /// again.
        /// </summary>
        internal void CheckIfOwnParticlesAreVisiting()
        {
            for (int i = VisitingParticles.Count - 1; i >= 0; i--)
            {
                if (VisitingParticles[i].OwnerField == this)
                {
                    OwnParticlesCurrentlyVisiting.Remove(VisitingParticles[i].OwnerFieldParticleIndex);
                    VisitingParticles.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Returns true without moving anything when the pool grew, so the caller can redistribute;
        /// otherwise moves all particles and returns false.
        /// </summary>
        internal bool MoveParticlesAndUpdateField(List<ConnectableTracerField> neighbors, float timeStep, int particleLifeTime, float viewerElevation)
        {
            TimeStep = timeStep;

            // A new lifetime re-randomises every owned age into 0 to lifetime - 1.
            if (particleLifeTime != ParticleLifetime)
            {
                ParticleLifetime = particleLifeTime;
                foreach (Particle part in ParticlesThisFieldOwns)
                    part.Age = (int)(_r.NextDouble() * ParticleLifetime);
                    
            }
            

            // Rebuilt each step because TimeStep can change between calls.
            RungeKuttaMethod = new RasterRungeKutta(RungeKuttaOrder.RK2, Velocities, TimeStep);

            // Recomputed each step so the count check below follows the viewer's current height.
            SetCorrectAreaDivisorMultiplier(viewerElevation);

            if (SetParticleListCountUsingArea(AreaDivisor)) return true;

            // One random value per owned slot and per visitor, used to pick the reset cell for
            // particle i.
            double[] ownRands = new double[ParticlesThisFieldOwns.Count];
            for (int i = 0; i < ownRands.Length; i++)
            {
                ownRands[i] = _r.NextDouble();
            }

            double[] visitingRands = new double[VisitingParticles.Count];
            for (int i = 0; i < visitingRands.Length; i++)
            {
                visitingRands[i] = _r.NextDouble();
            }

            // Moves owned particles in [start, end). X is checked against the column count
            // GetLength(1) and Y against the row count GetLength(0).
            Action<int, int> process = delegate (int start, int end)
            {
                for (int i = start; i < end; i++)
                {
                    if (!OwnParticlesCurrentlyVisiting.ContainsKey(i))
                    {
                        Particle particle = ParticlesThisFieldOwns[i];

                        Point2D curPos = particle.Position;
                        Point2D nextPos;
                        Vector2D vel = GetVelocity(curPos);

                        // A particle at a null point or in a cell with null velocity is sent back
                        // to a random valid cell.
                        if (curPos == Point2D.NullPoint || vel == Vector2D.NullVelocity)
                        {
                            ResetParticle(i, ownRands[i]);
                            continue;
                        }

                        nextPos = RungeKuttaMethod.Step(curPos);
                        if (nextPos == Point2D.NullPoint || nextPos.X < 0 || nextPos.X >= Velocities.GetLength(1)
                                || nextPos.Y < 0 || nextPos.Y >= Velocities.GetLength(0))
                        {
                            // Fallback Euler step using the velocity of the current cell.
                            nextPos = curPos.Move(vel * TimeStep);
                            if (nextPos == Point2D.NullPoint || nextPos.X < 0 || nextPos.X >= Velocities.GetLength(1)
                                || nextPos.Y < 0 || nextPos.Y >= Velocities.GetLength(0))
                            {
                                // Both steps left the grid, so the particle is offered to the
                                // neighbours in list order; if none contains it, it is reset.
                                if (FindNewPosUsingNeighbors(neighbors, ownRands, i, nextPos, out Vector2D newVel, out Point2D newParticlePos, out ConnectableTracerField neighbor))
                                {
                                    if (newVel == Vector2D.NullVelocity || newVel == OutOfBoundsVelocity)
                                    {
                                        ResetParticle(i, ownRands[i]);
                                        continue;
                                    }

                                    // The particle keeps its slot here but takes the neighbour's
                                    // grid coordinates and joins the neighbour's visitors.
                                    // Recording the slot makes process() skip it until it is
                                    // reclaimed or reset.
                                    VisitingParticle newVisitingPart = particle as VisitingParticle;
                                    newVisitingPart.Position = newParticlePos;
                                    newVisitingPart.Age++;
                                    // Keeps the neighbour's processVisiting from moving it a
                                    // second time if that field steps later in the same turn.
                                    newVisitingPart.MovedThisTurn = true;

                                    if (newVisitingPart.Age > ParticleLifetime)
                                    {
                                        ResetParticle(i, ownRands[i]);
                                        continue;
                                    }

                                    neighbor.VisitingParticles.Add(newVisitingPart);
                                    OwnParticlesCurrentlyVisiting.Add(i, newVisitingPart);
                                    continue;
                                }
                                else
                                {
                                    ResetParticle(i, ownRands[i]);
                                    continue;
                                }
                            }
                        }
                        particle.Position = nextPos;
                        particle.Age++;

                        // Ages run up to ParticleLifetime inclusive; the step that passes it
                        // resets the particle.
                        if (particle.Age > ParticleLifetime)
                        {
                            ResetParticle(i, ownRands[i]);
                        }
                    }
                }
            };

            // Moves visitors in [start, end). Removals go to the copy newVisiting so that index i
            // into VisitingParticles stays valid through the loop. Resets go through the owner
            // field, which also clears the owner's away record.
            Action<int, int> processVisiting = delegate (int start, int end)
            {
                List<VisitingParticle> newVisiting = new List<VisitingParticle>(VisitingParticles);
                for (int i = start; i < end; i++)
                {
                    // Skips particles another field handed over this turn, since they were already
                    // advanced.
                    if (!VisitingParticles[i].MovedThisTurn)
                    {
                        Particle particle = VisitingParticles[i];
                        Point2D curPos = particle.Position;
                        Point2D nextPos;

                        Vector2D vel = GetVelocity(curPos);

                        if (curPos == Point2D.NullPoint || vel == Vector2D.NullVelocity)
                        {
                            ResetParticle(VisitingParticles[i].OwnerField, VisitingParticles[i].OwnerFieldParticleIndex, visitingRands[i]);
                            newVisiting.Remove(particle as VisitingParticle);
                            continue;
                        }

                        nextPos = RungeKuttaMethod.Step(curPos);
                        if (nextPos == Point2D.NullPoint || nextPos.X < 0 || nextPos.X >= Velocities.GetLength(1)
                                || nextPos.Y < 0 || nextPos.Y >= Velocities.GetLength(0))
                        {
                            nextPos = curPos.Move(vel * TimeStep);
                            if (nextPos == Point2D.NullPoint || nextPos.X < 0 || nextPos.X >= Velocities.GetLength(1)
                                || nextPos.Y < 0 || nextPos.Y >= Velocities.GetLength(0))
                            {
                                if(FindNewPosUsingNeighbors(neighbors, visitingRands, i, nextPos, out Vector2D newVel, out Point2D newParticlePos, out ConnectableTracerField neighbor))
                                {
                                    if(newVel == Vector2D.NullVelocity || newVel == OutOfBoundsVelocity)
                                    {
                                        ResetParticle(VisitingParticles[i].OwnerField, VisitingParticles[i].OwnerFieldParticleIndex, visitingRands[i]);
                                        newVisiting.Remove(particle as VisitingParticle);
                                        continue;
                                    }

                                    VisitingParticle newVisitingPart = particle as VisitingParticle;
                                    newVisitingPart.Position = newParticlePos;
                                    newVisitingPart.Age++;
                                    newVisitingPart.MovedThisTurn = true;

                                    // An expired particle is reset through its owner instead of
                                    // being handed on; in both cases this field drops it below.
                                    if (newVisitingPart.Age > ParticleLifetime)
                                    {
                                        ResetParticle(VisitingParticles[i].OwnerField, VisitingParticles[i].OwnerFieldParticleIndex, visitingRands[i]);
                                    }
                                    else
                                    {
                                        neighbor.VisitingParticles.Add(newVisitingPart);
                                    }
                                    newVisiting.Remove(particle as VisitingParticle);
                                    continue;
                                }
                                else
                                {
                                    ResetParticle(VisitingParticles[i].OwnerField, VisitingParticles[i].OwnerFieldParticleIndex, visitingRands[i]);
                                    newVisiting.Remove(particle as VisitingParticle);
                                    continue;
                                }
                            }
                        }
                        particle.Position = nextPos;
                        particle.Age++;

                        if (particle.Age > ParticleLifetime)
                        {
                            ResetParticle(VisitingParticles[i].OwnerField, VisitingParticles[i].OwnerFieldParticleIndex, visitingRands[i]);
                            newVisiting.Remove(particle as VisitingParticle);
                        }
                    }
                }
                // The pruned copy becomes this field's visitor list.
                VisitingParticles = newVisiting;
            };

            // Owned particles move before visitors, and own particles handed away go to the
            // neighbours' lists, not this one's.
            process(0, ParticlesThisFieldOwns.Count);
            // All visitors are processed, starting from the first one.
            processVisiting(0, VisitingParticles.Count);

            return false;
        }

        /// <summary>
        /// Turns the grid position into world coordinates via CellSize and the view window's Left
        /// and Bot, and takes the first neighbour whose window holds that point. With CellSize 10,
        /// Left 100, Bot 0 and position (12.5, 3), the world point is (225, 30); a neighbour with
        /// Left 200, Bot 0 and cell size 5 gets (5, 6). If no neighbour matches, it returns false
        /// with all outputs null.
        /// </summary>
        private bool FindNewPosUsingNeighbors(List<ConnectableTracerField> neighbors, double[] ownRands, int i, Point2D curPos, out Vector2D curVel, out Point2D newPos, out ConnectableTracerField foundNeighbor)
        {
            bool found = false;
            newPos = null;
            curVel = null;
            foundNeighbor = null;
            foreach (ConnectableTracerField neighbor in neighbors)
            {
                Point2D particleWorldCoordinates = new Point2D((float)(curPos.X * CellSize) + ViewWindow.Left, (float)(curPos.Y * CellSize) + ViewWindow.Bot);
                if (neighbor.ViewWindow.IsOOB(particleWorldCoordinates))
                    continue;

                // Compares row count with column count for both grids and throws if either
                // differs.
                if (Velocities.GetLength(0) != Velocities.GetLength(1) || neighbor.Velocities.GetLength(0) != neighbor.Velocities.GetLength(1))
                {
                    throw new NotImplementedException("ConnectableTracerField does not support rectangular cells");
                }

                newPos = GetNewPosWithDifferingCellSizeNeighbor(neighbor, particleWorldCoordinates);
                // The upper bounds accept a position equal to the grid size; GetVelocity then
                // returns OutOfBoundsVelocity, which the callers treat as a reset.
                if (newPos.X >= 0 && newPos.X <= neighbor.Velocities.GetLength(1) && newPos.Y >= 0 && newPos.Y <= neighbor.Velocities.GetLength(0))
                {
                    found = true;
                    foundNeighbor = neighbor;
                    curVel = foundNeighbor.GetVelocity(newPos);

                    break;
                }
                newPos = null;

            }

            return found;
        }

        private Point2D GetNewPosWithDifferingCellSizeNeighbor(ConnectableTracerField neighbor, Point2D particleWorldCoordinates)
        {
            return new Point2D((particleWorldCoordinates.X - neighbor.ViewWindow.Left) / (float)neighbor.CellSize,
                (particleWorldCoordinates.Y - neighbor.ViewWindow.Bot) / (float)neighbor.CellSize);
        }

        /// <summary>
        /// Resets the slot in the owning field and removes its away record, so the owner moves it
        /// as its own again; removing an absent key does nothing.
        /// </summary>
        private void ResetParticle(ConnectableTracerField owningField, int index, double rand)
        {

            owningField.ResetParticle(index, rand);
            owningField.OwnParticlesCurrentlyVisiting.Remove(index);
        }

        /// <summary>
        /// rand is in [0, 1), so (int)(rand * ValidCells.Count) is a valid index and the particle
        /// lands at the centre of that cell. An empty ValidCells makes the indexer throw. Slots
        /// beyond a trimmed list are ignored.
        /// </summary>
        protected void ResetParticle(int particleIdx, double rand)
        {
            Point cell = ValidCells[(int)(rand * ValidCells.Count)];

            Point2D newPos = new Point2D(cell.X + .5f, cell.Y + .5f);
            if (particleIdx > ParticlesThisFieldOwns.Count - 1)
            {
                return;
            }
            ParticlesThisFieldOwns[particleIdx].Position = newPos;
            ParticlesThisFieldOwns[particleIdx].Age = 0;
            (ParticlesThisFieldOwns[particleIdx] as VisitingParticle).MovedThisTurn = false;
        }

        /// <summary>
        /// Reseeds _r from the clock on each call. New particles get ages spread over 0 to
        /// ParticleLifetime - 1, and their owner index is the slot they are appended to.
        /// </summary>
        protected void AddNewParticles(int count)
        {
            _r = new Random((int)(DateTime.Now.Ticks % 2000000000));

            for (int i = 0; i < count; i++)
            {
                double rand = _r.NextDouble();
                double rand2 = _r.NextDouble();

                Point cell = ValidCells[(int)(rand2 * ValidCells.Count)];

                Point2D pos = new Point2D(cell.X + 0.5f, cell.Y + 0.5f);

                ParticlesThisFieldOwns.Add(new VisitingParticle((int)((float)rand * ParticleLifetime), pos, this, ParticlesThisFieldOwns.Count));
            }
        }

        /// <summary>
        /// With Area 1,000,000, divisor 12500, multiplier 4 and 80% valid cells, the count is
        /// 1,000,000 / 50,000 * 0.8 = 16.
        /// </summary>
        private void GenerateParticleList()
        {
            float portionOfValidCells = ValidCells.Count / (float)(Velocities.GetLength(0) * Velocities.GetLength(1));
            int numParticles = (int)(Area / (AreaDivisor * AreaDivisorMultiplier) * portionOfValidCells);
            ParticlesThisFieldOwns = new List<Particle>(numParticles);

            AddNewParticles(numParticles);
        }

        /// <summary>
        /// Uses the same formula with the new divisor. A positive difference is excess, trimmed
        /// from the end so the remaining slot indexes stay unchanged; a negative difference is
        /// added.
        /// </summary>
        internal void ResetParticleListToInitialCount(int areaDivisor)
        {
            AreaDivisor = areaDivisor;
            float portionOfValidCells = ValidCells.Count / (float)(Velocities.GetLength(0) * Velocities.GetLength(1));
            int numParticles = (int)(Area / (AreaDivisor * AreaDivisorMultiplier) * portionOfValidCells);

            int particlesToAdd = ParticlesThisFieldOwns.Count - numParticles;
            if (particlesToAdd < 0)
            {
                particlesToAdd = -particlesToAdd;
                AddNewParticles(particlesToAdd);
            }
            else if (particlesToAdd > 0)
            {
                ParticlesThisFieldOwns.RemoveRange(ParticlesThisFieldOwns.Count - particlesToAdd, particlesToAdd);
            }
        }

        /// <summary>
        /// Same resize as above, but to an explicit count.
        /// </summary>
        internal void SetParticleListToCount(int count)
        {
            int amount = ParticlesThisFieldOwns.Count - count;
            if (amount < 0)
            {
                amount = -amount;
                AddNewParticles(amount);
            }
            else if (amount > 0)
            {
                ParticlesThisFieldOwns.RemoveRange(ParticlesThisFieldOwns.Count - amount, amount);
            }
        }

        /// <summary>
        /// This method sets the ConnectableTracerField's particle count by the provided area divisor argument.
        /// </summary>
        /// <param name="areaDivisor"></param>
        /// <returns>True if particles were added, false otherwise</returns>
        internal bool SetParticleListCountUsingArea(double areaDivisor)
        {
            float portionOfValidCells = ValidCells.Count / (float)(Velocities.GetLength(0) * Velocities.GetLength(1));
            int numParticles = (int)(Area / (areaDivisor * AreaDivisorMultiplier) * portionOfValidCells);
            bool returnVal = false;

            int particlesToAdd = ParticlesThisFieldOwns.Count - numParticles;
            if (particlesToAdd < 0)
            {
                particlesToAdd = -particlesToAdd;
                AddNewParticles(particlesToAdd);
                returnVal = true;
            }
            else if (particlesToAdd > 0)
            {
                ParticlesThisFieldOwns.RemoveRange(ParticlesThisFieldOwns.Count - particlesToAdd, particlesToAdd);
            }

            // Stored after resizing, so later calls from MoveParticlesAndUpdateField keep this
            // count unless the multiplier changes.
            AreaDivisor = areaDivisor;
            return returnVal;
        }

        /// <summary>
        /// Truncates to cell indexes and reads Velocities[row, column]; values between -1 and 0
        /// truncate to cell 0.
        /// </summary>
        protected Vector2D GetVelocity(Point2D input)
        {
            int x = (int)input.X;
            int y = (int)input.Y;

            if (x < 0 || x >= Velocities.GetLength(1))
                return OutOfBoundsVelocity;

            if (y < 0 || y >= Velocities.GetLength(0))
                return OutOfBoundsVelocity;

            return Velocities[y, x];
        }
    }
}
