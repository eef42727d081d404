namespace nsoftware.core
{
	using System;
	using System.Globalization;

	/// <summary>
	///   The Pops component is a complete client for the POP3 protocol.
	/// </summary>
	/// <remarks>
	///   The Pops component is a complete client for the POP3 protocol.
	///   <br/>The POP (Post Office Protocol) is the most common way for email clients on the Internet to obtain messages.
	///   <br/>The component supports authentication using APOP, plain-text passwords, and CRAM-MD5. It supports retrieving, deleting, and traversing messages on the server.
	/// </remarks>
	internal class PopClient : ips62c24aj
	{
		private int currentAction = 0;
		private int parseState = 0;

		private int messageCount = 0;
		private int totalSize = 0;
		private int messageNumber = 1;
		private j2cs.ips62c24a customCommand = j2cs.ips62c24a.d("");
		private j2cs.ips62c24a user = j2cs.ips62c24a.d("");
		private j2cs.ips62c24a password = j2cs.ips62c24a.d("");

		private j2cs.ips62c24a lastHeader = j2cs.ips62c24a.d("");

		protected internal static byte[] positiveReply = ips62c24p.b(j2cs.ips62c24a.d("+"));
		protected internal static byte[] startTlsCommand = ips62c24p.b(j2cs.ips62c24a.k(j2cs.ips62c24a.d("STLS"), ips62c24bf.g));

		private int maxLines;
		private int charCount;

		private j2cs.ips62c24c headers;

		private ips62c24u messageText;
		private int messageSize = 0;
		private bool atLineStart;
		private bool startTlsSent;

		private ips62c24ae listener;

		/// <summary>
		///   Constructs the class.
		/// </summary>
		/// <remarks>
		///   The first argument receives the component's events when it is a listener.
		/// </remarks>
		public PopClient(object owner, object context) : base(owner, context)
		{
				if ((owner is ips62c24ae))
				 {
					listener = (ips62c24ae)(owner);
				}
				ae(ips62c24bf.fv);
				try
				 {
					be(20000);
					a8(20000);
					bd(110);
				}
				catch (ips62c24l)
				 {
				}
				ky = 110;
		}

		protected internal override j2cs.ips62c24a bj(ips62c24z setting)
		{
				j2cs.ips62c24a result;

				if (setting.a(j2cs.ips62c24a.d("MaxLineLength")))
				 {
					if (!setting.b())
					 {
						a8(setting.c());
						result = ips62c24bf.d;
					}
					else
					 {
						result = j2cs.ips62c24a.d(j2cs.ips62c24a.l(ips62c24bf.d) + this.c2());
					}
				}
				else
				 {
					result = base.bj(setting);
				}
				return result;
		}

		/// <summary>
		///   Logs in to the POP server.
		/// </summary>
		/// <remarks>
		///   Logs in to the POP server.
		/// </remarks>
		public void b3()
		{
				a3(1);
		}

		/// <summary>
		///   Deletes the current message.
		/// </summary>
		/// <remarks>
		///   Deletes the current message.
		/// </remarks>
		public void cj()
		{
				a3(4);
		}

		/// <summary>
		///   Logs out and disconnects from the mail server.
		/// </summary>
		/// <remarks>
		///   Logs out and disconnects from the mail server.
		/// </remarks>
		public void bu()
		{
				a3(2);
		}

		public void b2()
		{
				a3(0);
		}

		/// <summary>
		///   Resets the session, undoing the deletions made in it.
		/// </summary>
		/// <remarks>
		///   Resets the session, undoing the deletions made in it.
		/// </remarks>
		public void cm()
		{
				a3(5);
		}

		/// <summary>
		///   Retrieves the current message.
		/// </summary>
		/// <remarks>
		///   Retrieves the current message.
		/// </remarks>
		public void cl()
		{
				a3(3);
		}

		/// <summary>
		///   Retrieves the headers of the current message.
		/// </summary>
		/// <remarks>
		///   Retrieves the headers of the current message.
		/// </remarks>
		public void ck()
		{
				// -1 makes the retrieve action send "TOP n 0", which returns headers only; the
				// earlier value comes back even when retrieval fails.
				int savedMaxLines = maxLines;

				maxLines = -1;
				try
				 {
					a3(3);
				}
				finally
				 {
					maxLines = savedMaxLines;
				}
		}

		/// <summary>
		///   Lists the sizes of all the messages on the server.
		/// </summary>
		/// <remarks>
		///   Lists the sizes of all the messages on the server.
		/// </remarks>
		public void bs()
		{
				a3(7);
		}

		/// <summary>
		///   Lists the unique ids of all the messages on the server.
		/// </summary>
		/// <remarks>
		///   Lists the unique ids of all the messages on the server.
		/// </remarks>
		public void b4()
		{
				a3(8);
		}

		/// <summary>
		///   Converts a mail date string to the MM/dd/yyyy HH:mm:ss format.
		/// </summary>
		/// <remarks>
		///   Converts a mail date string to the MM/dd/yyyy HH:mm:ss format.
		/// </remarks>
		/// <param name="dateString">
		///   The date to convert.
		/// </param>
		/// <returns>The converted date.</returns>
		public j2cs.ips62c24a ak(j2cs.ips62c24a dateString)
		{
				return DateConverter.a(dateString);
		}

		internal override bool h(byte[] response, bool endOfLine, byte[][] reply)
		{
				// A reply starting with "+" is taken as the go-ahead for STARTTLS, and only once
				// per connection; the flag is cleared before each new connection.
				if (ips62c24u.j(response, positiveReply) == 0)
				 {
					if (startTlsSent)
					 {
						// Returning true a second time ends the exchange instead of sending the
						// command again.
						return true;
					}
				    startTlsSent = true;
				    reply[0] = startTlsCommand;
				}
				else
				 {
					// Any other reply means the server refused the secure switch; the error is
					// recorded, not thrown here.
					s(new PopError(171, j2cs.ips62c24a.k(j2cs.ips62c24a.k(j2cs.ips62c24a.d("POP protocol error. "), ips62c24p.z(response)), j2cs.ips62c24a.d("."))));
				}
				return false;
		}

		private void ag(j2cs.ips62c24a command)
		{
				if (command != null)
				 {
					this.er(0, command);
				}
				// A null command sends nothing and only reads a reply; the greeting after
				// connecting is read this way.
				d3(command, ips62c24bf.g);
				this.er(1, base.f);

				// POP3 replies that succeed start with "+OK"; any other reply is thrown as error
				// 171 holding the server's text.
				if (!base.f.j("+"))
				 {
					throw new PopError(171, j2cs.ips62c24a.k(j2cs.ips62c24a.k(j2cs.ips62c24a.d("POP protocol error. "), base.f), j2cs.ips62c24a.d(".")));
				}
		}

		private void br()
		{
				lastHeader = ips62c24bf.d;

				// When the flag is zero no copies of headers or text are kept; the getters then
				// return the default value.
				if (((ips62c24cc)this).e == 0L)
				 {
					headers = null;
					messageText = null;
				}
				else
				 {
					headers = new j2cs.ips62c24c();
					messageText = new ips62c24u();
				}
		}

		/// <summary>
		/// The lock is let go during the loop so events can run; the loop ends when the line
		/// handler sets parseState back to 0 at the terminating "." line or on an entry that cannot
		/// be parsed.
		/// </summary>
		private void bq()
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					this.h(true);
					while (parseState != 0)
					 {
						this.dl();
					}
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
				this.h(false);
		}

		private void bp()
		{
				this.ag(j2cs.ips62c24a.d("STAT"));
				// A STAT reply reads "+OK count size"; the count starts at index 4, after "+OK ",
				// and the search for the space starts at 5.
				int separator = base.f.a(' ', 5);
				j2cs.ips62c24a field = j2cs.ips62c24a.d(base.f.c(4, separator));

				messageCount = int.Parse(j2cs.ips62c24a.l(field));
				field = j2cs.ips62c24a.d(base.f.m(separator + 1));
				totalSize = int.Parse(j2cs.ips62c24a.l(field));
		}

		internal void bn()
		{
				base.bn();
				((ips62c24bf)this).q.ai();
		}

		/// <summary>
		///   Returns true when no action is in progress.
		/// </summary>
		/// <remarks>
		///   Returns true when no action is in progress.
		/// </remarks>
		public bool by()
		{
				return currentAction == 0;
		}

		/// <summary>
		///   Performs the desired action.
		/// </summary>
		/// <remarks>
		///   Performs the desired action.
		/// </remarks>
		/// <param name="action">
		///   An integer code that specifies the action.
		/// </param>
		public void a3(int action)
		{
				a0(action);
		}

		private void a0(int action)
		{
				if (action == 0)
				 {
					a6();
				}
				else
				 {
					// Only one action may run at a time; a second call while busy fails with 174.
					j2cs.ips62c24g.d(((ips62c24bf)this).s);
					try
					 {
						if (currentAction != 0)
						 {
							throw new PopError(174);
						}
						this.bn();
						currentAction = action;
					}
					finally
					 {
						j2cs.ips62c24g.c(((ips62c24bf)this).s);
					}
					try
					 {
						switch (action)
						 {
							case 1:

							// The sign-in connects only when there is no connection yet, so
							// calling it again on an open connection only repeats the login.
							if (!c5())
							 {
								totalSize = 0;
								messageCount = 0;
								this.er(2, j2cs.ips62c24a.d("Connecting to mail server."));

								this.startTlsSent = false;
								cq();

								a5(1);
								// The greeting is read here unless the connection mode already
								// read it during the secure switch.
								if (this.iy != 2)
								 {
									this.ag(null);
								}
							}

							switch (base.k)
							 {
								case 0:
								this.ag(j2cs.ips62c24a.k(j2cs.ips62c24a.d("USER "), user));

								this.ag(j2cs.ips62c24a.k(j2cs.ips62c24a.d("PASS "), password));

								break;
								case 1:
								this.ag(j2cs.ips62c24a.d("AUTH CRAM-MD5"));

								// The server challenge is the text after the first space of the "+
								// " reply.
								j2cs.ips62c24a challenge = j2cs.ips62c24a.d(base.f.m(base.f.i(" ") + 1));
								j2cs.ips62c24a answer = new j2cs.ips62c24a(ei(ips62c24p.c(challenge), this.user, this.password));
								this.ag(answer);

								break;
								case 2:
								// APOP sends the user and a digest built from the timestamp in the
								// greeting.
								this.ag(j2cs.ips62c24a.k(j2cs.ips62c24a.k(j2cs.ips62c24a.k(j2cs.ips62c24a.d("APOP "), user), j2cs.ips62c24a.d(" ")), this.bo()));

								break;
							}
							break;

							case 2:

							if (c5())
							 {
								try
								 {
									this.er(2, j2cs.ips62c24a.d("Forcing disconnection from POP server."));
									this.ag(j2cs.ips62c24a.d("QUIT"));
								}
								finally
								 {
									e(false);
								}
							}
							break;

							case 5:

							this.ag(j2cs.ips62c24a.d("RSET"));

							break;

							case 4:

							this.ag(j2cs.ips62c24a.d("DELE " + this.messageNumber));

							break;

							case 3:

							j2cs.ips62c24a retrieveCommand;
							// The retrieve command is chosen under the lock so message number and
							// line limit are read together; -1 asks for headers only.
							j2cs.ips62c24g.d(((ips62c24bf)this).s);
							try
							 {
								br();

								switch (maxLines)
								 {
									case -1:
									retrieveCommand = j2cs.ips62c24a.d("TOP " + this.messageNumber + " 0");
									break;
									case 0:
									retrieveCommand = j2cs.ips62c24a.d("RETR " + this.messageNumber);
									break;
									default:
									retrieveCommand = j2cs.ips62c24a.d("TOP " + this.messageNumber + " " + maxLines);
									break;
								}
							}
							finally
							 {
								j2cs.ips62c24g.c(((ips62c24bf)this).s);
							}

							this.ag(retrieveCommand);

							// After the command succeeds, reply lines are parsed as headers first
							// (state 1), and the body length counter starts again at zero.
							parseState = 1;
							charCount = 0;

							this.bq();
							break;

							case 7:

							this.ag(j2cs.ips62c24a.d("LIST"));

							parseState = 3;

							this.bq();
							break;

							case 8:

							this.ag(j2cs.ips62c24a.d("UIDL"));

							parseState = 4;

							this.bq();
							break;

							case 9:

							this.bp();

							break;

							case 10:

							this.ag(j2cs.ips62c24a.d("LIST " + this.messageNumber));

							break;

							case 11:

							this.ag(j2cs.ips62c24a.d("UIDL " + this.messageNumber));

							break;

							case 6:

							if (customCommand.p() > 0)
							 {
								this.ag(this.customCommand);
							}
							break;
						}
					}
					catch (ips62c24l error)
					 {
						s(error);
					}
					finally
					 {
						j2cs.ips62c24g.d(((ips62c24bf)this).s);
						try
						 {
							try
							 {
								// Any error stored by the event handlers is thrown here after the
								// action; for error 201 the connection is closed first without a
								// second error.
								if (((ips62c24cc)this).a != null)
								 {
									if (((ips62c24cc)this).a.b() == 201)
									 {
										try
										 {
											dv(false, true);
										}
										catch (ips62c24l)
										 {
										}
									}

									throw ((ips62c24cc)this).a;
								}
							}
							finally
							 {
								// The action is marked done whether or not an error is thrown, so
								// the next action can start.
								currentAction = 0;
								this.cb();
							}
						}
						finally
						 {
							j2cs.ips62c24g.c(((ips62c24bf)this).s);
						}
					}
				}
		}

		/// <summary>
		/// The greeting's timestamp starts at the first "&lt;"; when there is none, APOP cannot be
		/// used and error 10000 is thrown.
		/// </summary>
		private j2cs.ips62c24a bo()
		{
				int start = base.f.i("<");

				if (start == -1)
				 {
					throw new PopError(10000);
				}

				j2cs.ips62c24a timestamp = j2cs.ips62c24a.d(base.f.m(start));
				ips62c24a1 hasher = new ips62c24a1(null, ((ips62c24bf)this).s);
			   	hasher.ab(ips62c24p.b(j2cs.ips62c24a.k(timestamp, this.password)));
			   	// The bytes of timestamp plus password are hashed and the result is turned into
			   	// its text form, which is what the APOP command sends.
			   	hasher.a5(6);
			   	hasher.bu();
			   	hasher.ab(hasher.bw());
			   	hasher.a5(8);
			   	hasher.bu();

				return new j2cs.ips62c24a(hasher.bw());
		}

		public j2cs.ips62c24a ca()
		{
				return this.a3();
		}

		public void ah(j2cs.ips62c24a value)
		{
				this.ao(value);
		}

		/// <summary>
		///   Gets the port of the mail server.
		/// </summary>
		/// <remarks>
		///   Gets the port of the mail server.
		/// </remarks>
		/// <returns>
		///   The port.
		/// </returns>
		public int b1()
		{
				return this.dc();
		}

		/// <summary>
		///   Sets the port of the mail server.
		/// </summary>
		/// <remarks>
		///   Sets the port of the mail server.
		/// </remarks>
		/// <param name="port">
		///   The port.
		/// </param>
		public void a1(int port)
		{
		    bd(port);
		}

		/// <summary>
		///   Gets the user name.
		/// </summary>
		/// <remarks>
		///   Gets the user name.
		/// </remarks>
		/// <returns>
		///   The user name.
		/// </returns>
		public j2cs.ips62c24a cc()
		{
				return this.user;
		}

		/// <summary>
		///   Sets the user name.
		/// </summary>
		/// <remarks>
		///   Sets the user name.
		/// </remarks>
		/// <param name="value">
		///   The user name.
		/// </param>
		public void al(j2cs.ips62c24a value)
		{
				// Line breaks are removed so the value cannot end a command line early and add
				// another.
				user = (value != null) ? j2cs.ips62c24a.d(j2cs.ips62c24a.l(value).Replace("\r", "").Replace("\n", "")) : ips62c24bf.d;
		}

		/// <summary>
		///   Gets the password.
		/// </summary>
		/// <remarks>
		///   Gets the password.
		/// </remarks>
		/// <returns>
		///   The password.
		/// </returns>
		public j2cs.ips62c24a b0()
		{
				return this.password;
		}

		/// <summary>
		///   Sets the password.
		/// </summary>
		/// <remarks>
		///   Sets the password.
		/// </remarks>
		/// <param name="value">
		///   The password.
		/// </param>
		public void aj(j2cs.ips62c24a value)
		{
				password = (value != null) ? j2cs.ips62c24a.d(j2cs.ips62c24a.l(value).Replace("\r", "").Replace("\n", "")) : ips62c24bf.d;
		}

		/// <summary>
		///   Gets the unique id of the current message.
		/// </summary>
		/// <remarks>
		///   Gets the unique id of the current message.
		/// </remarks>
		/// <returns>
		///   The unique id, or an empty string when it is not available.
		/// </returns>
		public j2cs.ips62c24a bw()
		{
				j2cs.ips62c24a uid;

				if (!this.c5())
				 {
					uid = j2cs.ips62c24a.d("");
				}
				else
				 {
					try
					 {
						this.a0(11);
						// The reply "+OK n uid" holds the id after the second space; any failure,
						// and a closed connection, gives an empty string.
						uid = j2cs.ips62c24a.d(base.f.m(base.f.a(' ', 4) + 1));
					}
					catch (Exception)
					 {
						uid = j2cs.ips62c24a.d("");
					}
				}
				return uid;
		}

		/// <summary>
		///   Gets the number of messages in the mailbox.
		/// </summary>
		/// <remarks>
		///   Gets the number of messages in the mailbox.
		/// </remarks>
		/// <returns>
		///   The number of messages.
		/// </returns>
		public int ce()
		{
				// Each call sends STAT again; when it fails the last known count is returned.
				try
				 {
					this.a0(9);
				}
				catch (Exception)
				 {
				}

				return this.messageCount;
		}

		/// <summary>
		///   Gets the total size of the mailbox.
		/// </summary>
		/// <remarks>
		///   Gets the total size of the mailbox.
		/// </remarks>
		/// <returns>
		///   The total size.
		/// </returns>
		public int cf()
		{
				try
				 {
					this.a0(9);
				}
				catch (Exception)
				 {
				}

				return this.totalSize;
		}

		/// <summary>
		///   Gets the number of the current message.
		/// </summary>
		/// <remarks>
		///   Gets the number of the current message.
		/// </remarks>
		/// <returns>
		///   The message number.
		/// </returns>
		public int b8()
		{
				return this.messageNumber;
		}

		/// <summary>
		///   Sets the number of the current message.
		/// </summary>
		/// <remarks>
		///   Sets the number of the current message; values below 1 become 1.
		/// </remarks>
		/// <param name="number">
		///   The message number.
		/// </param>
		public void a5(int number)
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					// Changing the message drops the stored headers, text and size, so they are
					// not read for the wrong message.
					messageNumber = (number < 1) ? 1 : number;

					headers = null;
					messageText = null;

					messageSize = 0;
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		/// <summary>
		///   Gets the size of the current message.
		/// </summary>
		/// <remarks>
		///   Gets the size of the current message.
		/// </remarks>
		/// <returns>
		///   The size, or 0 when not connected.
		/// </returns>
		public int b9()
		{
				int size;

				if (!this.c5())
				 {
					size = 0;
				}
				else
				 {
					// The size is asked from the server once, with LIST n, and cached until the
					// message number changes; a zero size is asked again each time.
					if (messageSize == 0)
					 {
						try
						 {
							this.a0(10);
							messageSize = int.Parse(base.f.m(base.f.a(' ', 4) + 1));
						}
						catch (Exception)
						 {
						}
					}
					size = messageSize;
				}
				return size;
		}

		/// <summary>
		///   Gets the maximum number of body lines to retrieve.
		/// </summary>
		/// <remarks>
		///   Gets the maximum number of body lines to retrieve; 0 retrieves the whole message.
		/// </remarks>
		/// <returns>
		///   The maximum number of lines.
		/// </returns>
		public int bx()
		{
				return this.maxLines;
		}

		/// <summary>
		///   Sets the maximum number of body lines to retrieve.
		/// </summary>
		/// <remarks>
		///   Sets the maximum number of body lines to retrieve; 0 retrieves the whole message.
		/// </remarks>
		/// <param name="lines">
		///   The maximum number of lines.
		/// </param>
		public void a2(int lines)
		{
		    // Negative values become 0, so only the headers method can set -1.
		    this.maxLines = (lines > 0) ? lines : 0;
		}

		/// <summary>
		///   Sends a command to the server.
		/// </summary>
		/// <remarks>
		///   Sends a command to the server.
		/// </remarks>
		/// <param name="command">
		///   The command to send.
		/// </param>
		public void ai(j2cs.ips62c24a command)
		{
		    this.customCommand = (command != null) ? command : ips62c24bf.d;

		    this.a0(6);
		}

		/// <summary>
		///   Gets the headers of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the headers of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The headers.
		/// </returns>
		public j2cs.ips62c24a b6()
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					return (this.headers != null) ? this.headers.b() : ips62c24bf.d;
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		/// <summary>
		///   Gets the text of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the text of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The message text.
		/// </returns>
		public j2cs.ips62c24a bv()
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					if (this.messageText == null)
					 {
						return ips62c24bf.d;
					}
					try
					 {
						return messageText.t();
					}
					catch (ips62c24l)
					 {
						return messageText.w();
					}
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		/// <summary>
		///   Gets the subject of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the subject of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The subject.
		/// </returns>
		public j2cs.ips62c24a b7()
		{
				return ((ips62c24bf)this).q.g(ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("subject")));
		}

		/// <summary>
		///   Gets the sender of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the sender of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The sender.
		/// </returns>
		public j2cs.ips62c24a ch()
		{
				return ((ips62c24bf)this).q.g(ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("from")));
		}

		/// <summary>
		///   Gets the date of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the date of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The date.
		/// </returns>
		public j2cs.ips62c24a bz()
		{
				return ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("date"));
		}

		/// <summary>
		///   Gets the carbon-copy recipients of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the carbon-copy recipients of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The carbon-copy recipients.
		/// </returns>
		public j2cs.ips62c24a cg()
		{
				return ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("cc"));
		}

		/// <summary>
		///   Gets the reply-to address of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the reply-to address of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The reply-to address.
		/// </returns>
		public j2cs.ips62c24a bt()
		{
				return ((ips62c24bf)this).q.g(ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("reply-to")));
		}

		/// <summary>
		///   Gets the recipients of the last retrieved message.
		/// </summary>
		/// <remarks>
		///   Gets the recipients of the last retrieved message.
		/// </remarks>
		/// <returns>
		///   The recipients.
		/// </returns>
		public j2cs.ips62c24a ci()
		{
				return ips62c24aj.d2(this.b6(), j2cs.ips62c24a.d("to"));
		}

		public override void i(j2cs.ips62c24a name, int code, j2cs.ips62c24a detail, j2cs.ips62c24a extra)
		{
				if (listener != null)
				{
					listener.b(name, code, detail);
				}
		}

		public override void j(int code, j2cs.ips62c24a description)
		{
				if (code == 0)
				 {
					this.er(2, j2cs.ips62c24a.d("Connected."));
				}
				else
				 {
					this.p(new PopError(172));
				}
		}

		public override void k(int code, j2cs.ips62c24a description)
		{
				if (((ips62c24cc)this).f != null)
				 {
					if (code == 0)
					 {
						this.er(2, j2cs.ips62c24a.d("Disconnected."));
					}
					else
					 {
						this.p(new PopError(172));
					}
				}
		}

		public override void m(byte[] line, bool endOfLine)
		{
				switch (parseState)
				 {
					case 0:

					base.m(line, endOfLine);

					break;

					case 1:

					if (endOfLine)
					 {
						// An empty line ends the headers; a lone "." line means the message had no
						// body, and it is handled again in body state to finish the message.
						if (line.Length == 0 || line.Length == 1 && line[0] == 46)
						 {
							if (base.g.p() > 0)
							 {
								try
								 {
									d4(0);
								}
								catch (ips62c24l error)
								 {
									s(error);
									p(error);
								}
							}

							this.atLineStart = true;
							this.parseState = 2;
							this.cd();

							if (line.Length == 1 && line[0] == 46)
							 {
								m(line, endOfLine);
							}
						}
						else
						 {
							j2cs.ips62c24a headerLine = ips62c24p.z(line);
							j2cs.ips62c24a field = ips62c24as.b(headerLine);
							j2cs.ips62c24a value = ips62c24as.a(headerLine);
							this.d2(field, value);

							// A line with no field name continues the previous header, so
							// lastHeader still names that header.
							if (field.p() > 0)
							 {
								lastHeader = field;
							}

							if (headers != null)
							 {
								if (field.p() > 0)
								 {
									headers.a(j2cs.ips62c24a.l(field)).a(":");
								}

								headers.a(" ").a(j2cs.ips62c24a.l(value)).a(j2cs.ips62c24a.l(ips62c24bf.g));
							}

							// The charset from Content-Type is applied to the stored text so bv()
							// can decode it.
							if (lastHeader.h("Content-Type"))
							 {
								((ips62c24bf)this).q.e(value);

								if (messageText != null)
								 {
									messageText.a(((ips62c24bf)this).q.aj());
								}
							}
						}
					}
					break;

					case 2:

					int dataLength = line.Length;

					// Dot-stuffing: a "." at line start is removed; a line of only "." ends the
					// message, fires the end event and wakes the waiting loop.
					if (atLineStart && dataLength > 0 && line[0] == 46)
					 {
						dataLength--;

						if (dataLength == 0)
						 {
							this.cp();
							b5();

							this.parseState = 0;

							j2cs.ips62c24g.b(((ips62c24bf)this).s);
							break;
						}

						byte[] original = line;
						line = new byte[dataLength];
						j2cs.ips62c24f.b(original, 1, line, 0, dataLength);
					   }

					// Only a full line lets the next chunk start a line; partial chunks keep the
					// dot check off.
					atLineStart = endOfLine;
					charCount = charCount + dataLength;
					if (endOfLine)
					  {
					     // Two is added for each line end, counting the CRLF taken off the line.
					     charCount = charCount + 2;
					  }

					try
					   {
						ej(line, endOfLine ? ips62c24bf.fv : ips62c24bf.b);
					  }
					catch (ips62c24l error)
					  {
						s(error);
						p(error);
					  }
					if (messageText != null)
					  {
						messageText.q(line).s(endOfLine ? ips62c24bf.fv : ips62c24bf.b);
					  }
					this.ef(charCount, line, endOfLine);
					break;

					case 3:
					j2cs.ips62c24a entry = new j2cs.ips62c24a(line);
					int separator = entry.t(' ');
					
					try
					 {
						// A line that does not parse as "number value", including the closing ".",
						// ends the listing.
						int number = int.Parse(entry.c(0, separator));
						int size = int.Parse(entry.m(separator + 1));
						l(number, size);
					}
					catch (Exception) 
					 {
						this.parseState = 0;
					}
					break;

					case 4:
					entry = new j2cs.ips62c24a(line);
					separator = entry.t(' ');
					try
					 {
						int uidNumber = int.Parse(entry.c(0, separator));
						j2cs.ips62c24a uid = j2cs.ips62c24a.d(entry.m(separator + 1));
						eq(uidNumber, uid);
					}
					catch (Exception) 
					 {
						this.parseState = 0;
					}
					break;
				}
		}

		public virtual void l(int number, int size)
		{
				if (this.listener != null)
				 {
					listener.b(number, ips62c24bf.d, size);
				}
		}

		public virtual void eq(int number, j2cs.ips62c24a uid)
		{
				if (this.listener != null)
				 {
					listener.b(number, uid, 0);
				}
		}

		public virtual void er(int direction, j2cs.ips62c24a text)
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					// Events are not raised once an error is stored, so a failed action reports
					// only its error.
					if (((ips62c24cc)this).a == null && this.listener != null)
					 {
						listener.c(direction, text);
					}
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		public virtual void d2(j2cs.ips62c24a field, j2cs.ips62c24a value)
		{
				if (((ips62c24cc)this).a == null && this.listener != null)
				 {
					this.listener.b(field, value);
				}
		}

		public virtual void cd()
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					if (((ips62c24cc)this).a == null && this.listener != null)
					 {
						listener.c();
					}
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		public virtual void ef(int count, byte[] text, bool endOfLine)
		{
				if (((ips62c24cc)this).a == null && this.listener != null)
				 {
					listener.b((long)count, text, endOfLine);
				}
		}

		public virtual void b5()
		{
				j2cs.ips62c24g.d(((ips62c24bf)this).s);
				try
				 {
					if (((ips62c24cc)this).a == null && this.listener != null)
					 {
						listener.b();
					}
				}
				finally
				 {
					j2cs.ips62c24g.c(((ips62c24bf)this).s);
				}
		}

		public override void p(ips62c24l error)
		{
				if ((((ips62c24cc)this).a == null && listener != null))
				{
					listener.b(error.b(), error.al());
				}
		}
	}

	/// <summary>
	/// Keyed hashing over a 64-byte block; key must be at least 64 bytes long, as made by
	/// MakeKeyBlock(), or the loops below index past its end.
	/// </summary>
	internal class Hmac
	{
		internal static byte[] Compute(ips62c24e digest, byte[] key, byte[] data)
		{
				byte[] innerPad = new byte[(64)];
				int innerIndex;

				// 54 (0x36) and 92 (0x5C) are the inner and outer pad bytes of the keyed-hash
				// construction.
				for (innerIndex = (0); innerIndex < (64); innerIndex++)
				 {
					innerPad[innerIndex] = (byte)(key[innerIndex] ^ (54));
				}
				byte[] outerPad = new byte[(64)];
				int outerIndex;

				for (outerIndex = (0); outerIndex < (64); outerIndex++)
				 {
					outerPad[outerIndex] = (byte)(key[outerIndex] ^ (92));
				}

				byte[] innerInput = new byte[(64) + data.Length];

				j2cs.ips62c24f.b(innerPad, (0), innerInput, (0), (64));
				j2cs.ips62c24f.b(data, (0), innerInput, (64), data.Length);

				byte[] innerHash = digest.i(innerInput);

				byte[] outerInput = new byte[(64) + innerHash.Length];

				j2cs.ips62c24f.b(outerPad, (0), outerInput, (0), (64));
				j2cs.ips62c24f.b(innerHash, (0), outerInput, (64), innerHash.Length);

				return digest.i(outerInput);
		}

		internal static byte[] MakeKeyBlock(ips62c24e digest, byte[] key)
		{
				byte[] block;

				// Keys longer than one block are first hashed, and the hash is padded with zero
				// bytes up to the 64-byte block that Compute() reads.
				if (key.Length > (64))
				 {
					block = digest.i(key);
					Array.Resize(ref block, (64));
				}
				else
				 {
					// Shorter keys are padded with zero bytes up to the 64-byte block.
					block = new byte[(64)];
					j2cs.ips62c24f.b(key, (0), block, (0), key.Length);
				}
				return block;
		}
	}

	internal class DateConverter
	{
		public static j2cs.ips62c24a lg = j2cs.ips62c24a.d("MM/dd/yyyy HH:mm:ss");
		public static string[] b = new String[]{"ddd, d MMM yy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm:ss zzz", "d MMM yy HH:mm:ss zzz", "d MMM yyyy HH:mm:ss zzz", "ddd, d MMM yy HH:mm:ss zz", "ddd, d MMM yyyy HH:mm:ss zz", "ddd, d MMM yy HH:mm:ss zzz", "ddd, d MMM yyyy HH:mm:ss zzz", "ddd, d MMM yy HH:mm:ss z", "ddd, d MMM yyyy HH:mm:ss z", "ddd, dd MMM yyyy HH:mm:ss 'GMT'", "dddd, MMMM dd, yyyy h:mm:ss tt", "dddd, MMMM dd yyyy h:mm tt", "R", "s", "U", "u", "G", "g", "F", "f"};
		private static System.Globalization.DateTimeFormatInfo formatInfo = new System.Globalization.CultureInfo("en-US", false).DateTimeFormat;

		internal static j2cs.ips62c24a a(j2cs.ips62c24a dateString)
		{
				DateTime parsed;

				try
				 {
					// Month and day names are read with en-US names whatever the device culture,
					// and the first pattern in the list that matches the whole string is used.
					parsed = DateTime.ParseExact(j2cs.ips62c24a.l(dateString), b, formatInfo, DateTimeStyles.AllowWhiteSpaces);
					// The result is formatted with the current culture; for example "Tue, 3 Jun
					// 2008 11:05:30 GMT" gives "06/03/2008 11:05:30" when the date separator is
					// '/', with the time in the local zone.
					return j2cs.ips62c24a.d(parsed.ToString(j2cs.ips62c24a.l(lg)));
				}
				catch(Exception) 
				 {
				}

				// Any parse failure becomes error 202.
				throw new ips62c24l(202, j2cs.ips62c24a.d("DateString is in an incorrect format."));
		}
	}

	/// <summary>
	/// Keyed hash using MD5; the key is turned into its block once, when the object is built.
	/// </summary>
	internal class HmacMd5 : Hmac
	{
		internal byte[] keyBlock;
		internal ips62c24e digest;

		internal HmacMd5(byte[] key)
		{
				try
				 {
					digest = ips62c24e.a("MD5");
				}
				catch (Exception error)
				 {
					throw new ips62c24l(error);
				}

				keyBlock = Hmac.MakeKeyBlock(digest, key);
		}

		public byte[] c(byte[] data)
		{
				return Hmac.Compute(digest, keyBlock, data);
		}
	}

	internal class BerReader
	{
		private byte[] buffer;
		private int position = 0;
		private int itemStart = 0;
		private int itemIndex = 0;
		private int limit;
		private int tag = 0;
		private int length = 0;
		private bool indefinite = false;
		private bool parentIndefinite = false;
		private bool endOfContents = false;
		private int ownerTag = 0;

		private BerReader parent = null;

		internal BerReader(byte[] data, int tagValue, BerReader outer)
		{
				buffer = data;
				ownerTag = tagValue;
				parentIndefinite = outer.indefinite;
				limit = data.Length;
				parent = outer;
		}

		internal BerReader(byte[] data)
		{
				buffer = data;
				limit = data.Length;
		}

		internal bool d()
		{
				return !g();
		}

		internal bool g()
		{
				int savedPosition = position;
				int savedLength = length;
				int savedTag = tag;
				bool hasMore;

				try
				 {
					m();

					if (endOfContents)
					 {
						hasMore = false;
					}
					else if (parentIndefinite)
					 {
						hasMore = true;
					}
					else
					 {
						// There is more only while the content of the element just read ends
						// inside the buffer; the buffer length, not the limit, is the bound here,
						// so a child reader looks past its own limit.
						hasMore = (position + length - (1)) < buffer.Length;
					}
				}
				catch (ips62c24l error)
				 {
					// Running out of bytes (447) while peeking means no further element, not an
					// error; any other failure is passed on.
					if (error.b() == 447)
					 {
						hasMore = false;
					}
					else
					 {
						throw error;
					}
				}

				// The peek must not move the reader, so position, length and tag go back to their
				// saved values whether or not an element was found.
				position = savedPosition;
				length = savedLength;
				tag = savedTag;

				return hasMore;
		}

		internal void h()
		{
				m();

				// The element must lie wholly inside the buffer before its content replaces the
				// buffer; afterwards the reader works on that content alone, starting at offset 0.
				if (position + length > buffer.Length)
				 {
					throw new CodecException(447);
				}

				byte[] content = new byte[length];

				j2cs.ips62c24f.b(buffer, position, content, (0), length);
				buffer = content;
				limit = length;
				position = itemStart = itemIndex = 0;
		}

		internal long a(int index)
		{
				c(index);
				m();
				int first = e();

				// Five content bytes are taken only when the first one is zero, that is a leading
				// pad byte; anything wider does not fit 32 bits.
				if (length > (5) || (length == (5) && first != (0)))
				 {
					throw new CodecException(446);
				}

				// A set top bit makes the value negative, so the shifts start from all ones to
				// sign-extend it; the mask at the end gives the low 32 bits as a non-negative
				// long. For the single byte 0xFF the result is 0xFFFFFFFF.
				int value = (first & (128)) == 0 ? 0 : -1;
				int count;

				for (count = (0); count < length; count++)
				 {
					value = value << (8) | f();
				}
				return value & (0xffffffffL);
		}

		internal byte[] b(int index)
		{
				c(index);
				return i();
		}

		internal BerReader j()
		{
				m();

				BerReader child = new BerReader(buffer, tag, this);
				child.position = position;

				// With a definite length the child may read only up to the end of this element;
				// with an indefinite one it keeps the full buffer limit and stops at
				// end-of-contents instead.
				if (!indefinite)
				 {
					child.limit = position + length;
				}
				return child;
		}

		internal void k()
		{
				if (!d())
				 {
					throw new CodecException(446);
				}

				// An element of indefinite length ends in two end-of-contents bytes, which are
				// skipped before the parent takes over the position.
				if (parentIndefinite)
				 {
					position = position + 2;
				}
				if (parent != null)
				 {
					parent.position = position;
				}
		}

		internal byte[] i()
		{
				m();

				byte[] content;

				if (!indefinite)
				 {
					if (position + length > buffer.Length)
					 {
						throw new CodecException(447);
					}

					content = new byte[length];
					j2cs.ips62c24f.b(buffer, position, content, (0), length);

					position = position + length;

					return content;
				}

				if ((tag & 32) == (0))
				 {
					throw new CodecException(446);
				}

				// Stepping back two bytes puts the reader on the tag and length of this element
				// again, so the child reader built next reads them itself and collects its
				// segments.
				position = position - 2;

				BerReader child = j();
				ips62c24u collected = new ips62c24u();

				// An indefinite-length string arrives as a run of segments up to end-of-contents;
				// their contents are joined in order into one array.
				while (!child.d())
				 {
					collected.s(child.i());
				}

				// Closing the child skips its end-of-contents bytes and moves this reader's
				// position past the whole element.
				child.k();

				return collected.y();
		}


		internal void m()
		{
				tag = f();

				// A low five bits of 31 mean a multi-byte tag; this reader accepts single-byte
				// tags only.
				if ((tag & 31) == 31)
				 {
					throw new CodecException(305);
				}

				l();
		}

		internal void l()
		{
				int lengthByte = f();

				// A tag and length that are both zero, ignoring the constructed bit, mark
				// end-of-contents; no length is read after it, so length and indefinite keep their
				// earlier values.
				endOfContents = (tag & (-33)) == 0 && (lengthByte & (-33)) == 0;

				if (endOfContents)
				 {
					return;
				}

				if ((lengthByte & (128)) > 0)
				 {
					lengthByte = (byte)(lengthByte & (-129));
					indefinite = lengthByte == 0;

					if (indefinite)
					 {
						return;
					}

					// Lengths longer than four bytes are refused, so the length always fits an
					// int.
					if (lengthByte > 4)
					 {
						throw new CodecException(446);
					}

					length = 0;

					int count;

					for (count = 0; count < lengthByte; count++)
					 {
						length = length << (8) | f();
					}
				}
				else
				 {
					length = lengthByte;
					indefinite = false;
				}
		}

		internal int e()
		{
				int value;

				if (position < limit)
				 {
					value = buffer[position] & (255);
				}
				else
				 {
					throw new CodecException(447);
				}

				return value;
		}

		internal int f()
		{
				int value;

				if (position < limit)
				 {
					value = buffer[position++] & (255);
				}
				else
				 {
					throw new CodecException(447);
				}

				return value;
		}

		internal void c(int index)
		{
				// Items are reached by skipping forward from the start, so asking for an earlier
				// index starts over at item 0.
				if (index < itemIndex)
				 {
					// Only itemStart is reset here; position is set from it on the next line.
					itemIndex = itemStart = (0);
				}

				position = itemStart;
				while (itemIndex < index)
				 {
					m();
					position = position + length;
					itemIndex++;
				}

				// Remembering where item index starts lets the next call with a higher index skip
				// on from here.
				itemStart = position;
		}
	}
}
