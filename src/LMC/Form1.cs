using System;
using System.Diagnostics;
using System.Reflection;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace LMC
{
    /// <summary>
    /// The main window holds the whole emulator. Its state is 100 memory values in ram[] mirrored
    /// by ram_txtbox, plus the CPU registers in cpu.
    /// </summary>
    public class Form1 : Form 
    {

/////////////////////////////////////////////////////////
//                                                     //
//                        L M C                        //
//               Little_Man_Computer                   //
//                                                     //
/////////////////////////////////////////////////////////

		private Label[] ram_label = new Label[100];
		private TextBox[] ram_txtbox = new TextBox[100];
		private Label[] cpu_label = new Label[4];
		/// <summary>
		/// Indices 0..99 match the two-digit address field of an instruction.
		/// </summary>
		private int[] ram = new int[100];

		private TextBox textBox1 = new TextBox();
		private TextBox textBox2 = new TextBox();
		private TextBox textBox3 = new TextBox();
		private Button[] lmcButton = new Button[6];
		private string current_file	= "";
		private bool saved = true;
		private Timer timer1 = new Timer();
		private HashSet<string> inst = new HashSet<string> { "ADD", "SUB", "STA", "LDA", "BRA", "BRZ", "BRP", "INP", "OUT", "HLT", "DAT" };
		Color lightGreen = Color.FromArgb(255, 128, 255, 128);

		private MenuStrip menuStrip1 = new MenuStrip();
		private ToolStripMenuItem fileToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem openToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem saveToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem saveAsToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem exportAsCSVToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem exitToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem helpToolStripMenuItem = new ToolStripMenuItem();
		private ToolStripMenuItem aboutToolStripMenuItem = new ToolStripMenuItem();

		private const string prog_name = "LMC";
		private const string prog_author = "by quatatra";
		private const string prog_version = "v0.6 (12/05/2026)";
		private const string prog_url = "https://homepage.example";
		private const bool debug = false;

		private enum mystate { RUN, STEP, HALT };

		/// <summary>
		/// mycpu is a struct held in a field, so its members are changed in place through cpu.
		/// </summary>
		private struct mycpu
		{
			public int counter, input, output, accumulator;
			public mystate state;			
		};

		private mycpu cpu;

		//determine whether line of kode contains an instruction
		private bool is_instruction(string word)
		{
			string match = word.ToUpper();

			if (inst.Contains(match))
			{
				return true;
			}

			return false;
		}

/////////////////////////////////////////////////////////
//                                                     //
//         MEMORY and CPU ORGANIZATION                 //
//                                                     //
/////////////////////////////////////////////////////////

		//clear memory of any data
		private void ram_clear()
		{
			Array.Clear(ram,0,ram.Length);
		}

        //refresh RAM memory text boxes
		private void ram_refresh()
		{
			for (int i=0;i<ram.Length;i++)
			{
		    	ram_txtbox[i].Text = ram[i].ToString();
			}
		}

        //reset CPU
		private void cpu_reset()
		{
			cpu.accumulator = 0;
			cpu.counter = 0;
			cpu.input = 0;
			cpu.output = 0;
			cpu.state = mystate.HALT;
		}

        //refresh CPU memory labels
		private void cpu_refresh()
		{
			cpu_label[0].Text = cpu.counter.ToString();
			cpu_label[1].Text = cpu.accumulator.ToString();
			cpu_label[2].Text = cpu.input.ToString();
			cpu_label[3].Text = cpu.output.ToString();
		}


/////////////////////////////////////////////////////////
//                                                     //
//         				RUN PROGRAM                    //
//                                                     //
/////////////////////////////////////////////////////////

        //run next program line
		private void run_prog()
		{
			// Ticks are stopped while an instruction runs because the INP dialog is modal and
			// keeps the message loop pumping. Without this, timer ticks could re-enter run_prog
			// before the input value is stored. The timer is re-enabled at the end of the method.
			timer1.Enabled = false;

			//get next line to run from program counter
			string mykode = ram_txtbox[cpu.counter].Text;
			mykode = mykode.Trim();

			// An empty memory box runs as "0", which halts. A program that runs past its last
			// assembled line therefore stops instead of failing to parse.
			if (mykode.Length ==0 ) mykode = "0";

//show which memory box we are at
	for(int i=0;i<ram.Length;i++)
	{
		// All boxes go back to the window colour first, so only the current instruction (green)
		// and its operand box (yellow) stay highlighted.
		ram_txtbox[i].BackColor = SystemColors.Window;
	}
	ram_txtbox[cpu.counter].BackColor = lightGreen;

//see if we have found the instruction 'HLT'
			if (int.Parse(mykode) == 0)
			{
				cpu.state = mystate.HALT;
				textBox3.AppendText(" HaLT!" + "\r\n");
			}
//check any other instructions that are 3 digits long
			else if (mykode.Length == 3 && mykode[0] != '-')
			{
				//extract instruction from kode string
				int command = int.Parse(mykode.Substring(0,1));
				//get location if needed
				int addr = int.Parse(mykode.Substring(1,2));

				//check whether address in range
				if ((addr < 0) || (addr >= ram.Length))
				{
					textBox3.AppendText("ERROR! Address " + addr.ToString() + " is out of range, should be 0 - 99" + "\r\n");
					cpu.state = mystate.HALT;
				}

				//now try and find a match for instruction
				switch (command)
				{
					//instruction mode
					case 0: cpu.counter++; break; //NOP

					case 1: //ADD
						textBox3.AppendText("ADD contents of box " + addr + " [" + ram[addr] + "] to the accumulator" + "\r\n");
	ram_txtbox[addr].BackColor = Color.Yellow;
						cpu.accumulator = cpu.accumulator + ram[addr];
						cpu.counter++;
						break;

					case 2: //SUB
						textBox3.AppendText("SUBtract contents of box " + addr + " [" + ram[addr] + "] from the accumulator" + "\r\n");
	ram_txtbox[addr].BackColor = Color.Yellow;
						cpu.accumulator = cpu.accumulator - ram[addr];
						cpu.counter++;
						break;

					case 3: //STA
						textBox3.AppendText("STore Accumulator contents [" + cpu.accumulator + "] in box " + addr + "\r\n");
	ram_txtbox[addr].BackColor = Color.Yellow;
						ram[addr] = cpu.accumulator;
						cpu.counter++;
						break;

					case 4: //no such instruction
						textBox3.AppendText("ERROR! Unknown instruction " + mykode + "\r\n");
						cpu.state = mystate.HALT;
						break;

					case 5: //LDA
						textBox3.AppendText("LoaD Accumulator with contents of box " + addr + " [" + ram[addr] + "]" + "\r\n");					
	ram_txtbox[addr].BackColor = Color.Yellow;
						cpu.accumulator = ram[addr];
						cpu.counter++;
						break;

					case 6: //BRA
						textBox3.AppendText("BRAnch to location " + addr + "\r\n");
						//jump to program set program counter to location (then execute next program instruction)
						cpu.counter = addr;							
						break;

					case 7: //BRZ
						textBox3.AppendText("BRanch if Zero in accumulator [" + cpu.accumulator + "]" + "\r\n");

						//if zero go to location (then execute next program instruction)
						if (cpu.accumulator == 0)
						{
							textBox3.AppendText(" It is, so branching to " + addr + "\r\n");
							cpu.counter = addr;
						}
						//otherwise continue to execute others
						else
						{
							textBox3.AppendText(" It is not, so continuing..." + "\r\n");
							cpu.counter++;
						}
						break;

					// The branch is taken for zero as well as for positive values, so a countdown
					// loop that subtracts 1 still branches once more at zero.
					case 8: //BRP
						textBox3.AppendText("BRanch if Positive (or zero) in accumulator [" + cpu.accumulator + "]" + "\r\n");

						//accumulator set to 0 or more
						if (cpu.accumulator >= 0)
						{
							textBox3.AppendText(" It is, so branching to " + addr + "\r\n");
							cpu.counter = addr;
						}
						//otherwise continue to execute others
						else
						{
							textBox3.AppendText(" It is not, so continuing..." + "\r\n");
							cpu.counter++;
						}
						break;

					//different instruction
					case 9: //INP or OUT
                        // Opcode 9 is split on the whole code. Any other 9xx value does nothing,
                        // but the counter still advances past it.
                        if (mykode == "901") //INP
                        {
							textBox3.AppendText("Getting INPUT from user" + "\r\n");

                            InputForm frmInput = new InputForm();
							frmInput.ShowDialog();

                            cpu.input = frmInput.value; //get input and place into cpu.input and accumulator
                            cpu.accumulator = cpu.input;
                            cpu_refresh();

							textBox3.AppendText(" Putting user INPUT [" + cpu.input + "] into accumulator" + "\r\n");
                        }

                        if (mykode == "902") //OUT
                        {
							textBox3.AppendText("OUTPUTing accumulator [" + cpu.accumulator + "]" + "\r\n");

							textBox2.AppendText(cpu.accumulator + "\r\n");

                            cpu.output = cpu.accumulator;
                            
                            cpu_label[3].Text = cpu.output.ToString();
                        }

						// The counter advances after both INP and OUT, so execution always
						// continues at the next box.
						cpu.counter++;

						break;
				}

				// The counter has two digits, so it wraps from box 99 back to box 0.
				cpu.counter %= ram.Length;

				textBox3.AppendText("\r\n");
			}
			else 
			{
				//error - not 3 long so stop!
				textBox3.AppendText("ERROR! Incorrect instruction length");
				cpu.state = mystate.HALT;
			}

			cpu_label[1].Text = cpu.accumulator.ToString();

			ram_refresh();
			cpu_refresh();

			timer1.Enabled = true;
		}



/////////////////////////////////////////////////////////
//                                                     //
//         			CONSTRUCTOR                        //
//                                                     //
/////////////////////////////////////////////////////////

		public Form1()
		{
//INITIALISE THE FORM
			this.Text = prog_name + " " + prog_version + " " + prog_author + " (" + prog_url + ")";

			ClientSize = new Size(780, 650);

			this.DoubleBuffered = true;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = true;
			StartPosition = FormStartPosition.CenterParent;

			// With RUN state, each tick executes one instruction, so a program runs at about two
			// instructions per second.
			timer1.Interval = 500;
			timer1.Tick += new EventHandler(timer1_Tick);

			this.FormClosing += Form1_FormClosing;


//added a simple menu

//MENU STRIP

	menuStrip1.Items.AddRange(new ToolStripItem[] {fileToolStripMenuItem, helpToolStripMenuItem});
	menuStrip1.Name = "menuStrip1";
	menuStrip1.Text = "menuStrip1";

	//FILE MENU 
		fileToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { openToolStripMenuItem, saveToolStripMenuItem, saveAsToolStripMenuItem, new ToolStripSeparator(), exportAsCSVToolStripMenuItem, new ToolStripSeparator(), exitToolStripMenuItem});
		fileToolStripMenuItem.Name = "fileToolStripMenuItem";
		fileToolStripMenuItem.Text = "&File";

		openToolStripMenuItem.Name = "openToolStripMenuItem";
		openToolStripMenuItem.Text = "Open";
		openToolStripMenuItem.ShortcutKeys = Keys.Control | Keys.O;
		openToolStripMenuItem.Click += openToolStripMenuItem_Click;

		saveToolStripMenuItem.Name = "saveToolStripMenuItem";
		saveToolStripMenuItem.Text = "Save";
		saveToolStripMenuItem.ShortcutKeys = Keys.Control | Keys.S;
		saveToolStripMenuItem.Click += saveToolStripMenuItem_Click;

		saveAsToolStripMenuItem.Name = "saveAsToolStripMenuItem";
		saveAsToolStripMenuItem.Text = "Save As";
		saveAsToolStripMenuItem.Click += saveAsToolStripMenuItem_Click;

		exportAsCSVToolStripMenuItem.Name = "exportAsCSVToolStripMenuItem";
		exportAsCSVToolStripMenuItem.Text = "Export RAM as CSV";
		exportAsCSVToolStripMenuItem.Click += exportAsCSVToolStripMenuItem_Click;

		exitToolStripMenuItem.Name = "exitToolStripMenuItem";
		exitToolStripMenuItem.Text = "Exit";
		exitToolStripMenuItem.ShortcutKeys = Keys.Alt | Keys.F4;
		exitToolStripMenuItem.Click += exitToolStripMenuItem_Click;

	//HELP MENU
		helpToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { aboutToolStripMenuItem});
		helpToolStripMenuItem.Name = "helpToolStripMenuItem";
		helpToolStripMenuItem.Text = "&Help";

		aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
		aboutToolStripMenuItem.Text = "Homepage";
		aboutToolStripMenuItem.ShortcutKeys = Keys.F1;
		aboutToolStripMenuItem.Click += aboutToolStripMenuItem_Click;
	
	//add button to menu toolbar on right - button with advertisement image, if clicked go to the offer
	Assembly asm = Assembly.GetExecutingAssembly();
	Bitmap[] myImages = new Bitmap[3];
   	string[] buttons = new string[] { "coin", "pound", "faucet" };
   	int i3 = 0;

	// Each image is read from an embedded resource named after prog_name and the button name. The
	// three names index both the images and the hints.
	foreach (string str in buttons)
	{
	    Stream myStream = asm.GetManifestResourceStream(prog_name + "." + str + ".gif");
	    myImages[i3] = new Bitmap(myStream);
	    i3++;
	}

	Random rnd = new Random();

	//TOOLSTRIP BUTTON - CLICK TO VISIT ADVERT LINK
	ToolStripButton tsb1 = new ToolStripButton();
   	tsb1.Alignment = ToolStripItemAlignment.Right;
   	tsb1.Click += new System.EventHandler(actionButton);

	//generate a random number between 0 and 2 (three types of image)
	int index = rnd.Next(3);
		
//show the image, name and hint of the chosen advert
	tsb1.Image = myImages[index];
	// The button's Name carries the chosen entry, so actionButton can tell which link to open.
	tsb1.Name = buttons[index];
	string[] hint = new string[] {"Visit Cointiply to earn free Bitcoins!", "Save money shopping online with TopCashback!", "Earn free crypto at Faucet Crypto!"  };
	tsb1.ToolTipText = hint[index];

	menuStrip1.ShowItemToolTips = true;
   	menuStrip1.Items.Add(tsb1);

	this.Controls.Add(menuStrip1);
	this.MainMenuStrip = menuStrip1;

//LMC APP

//LABELS LHS - ASSEMBLY, RAM and PROCESSOR
	Label label4 = new Label();
	label4.AutoSize = true;
	label4.ForeColor = Color.Green;
	label4.Top = menuStrip1.Height + 4;
	label4.Left = 12;
	label4.Text = "Assembly Program";
	this.Controls.Add(label4);

	Label label1 = new Label();
	label1.AutoSize = true;
	label1.ForeColor = Color.Blue;
	label1.Top = label4.Top;
	label1.Left = 205;
	label1.Text = "R.A.M. / Memory Boxes";
	this.Controls.Add(label1);

//Memo1 - assembly
	textBox1.Left = 12;
	textBox1.Top = label4.Top + label4.Height;
	textBox1.Multiline = true;
	textBox1.Name = "textBox1";
	textBox1.Size = new Size(178, 321);
	textBox1.Text = "Memo1";
	textBox1.TextChanged += textBox1_TextChanged;
	this.Controls.Add(textBox1);

	string [] caption  = 
	                    {"Assemble to R.A.M.",
                        "Clear Assembly",   
                        "Run / Halt Program",
                        "Step",
                        "Reset PC",
                        "Clear R.A.M."};

	for (i3=0;i3<caption.Length;i3++)
	{
    	lmcButton[i3] = new Button();
    	lmcButton[i3].Left = 12;
    	lmcButton[i3].Top = 8 + textBox1.Top + textBox1.Height + i3 * 32;
    	lmcButton[i3].Name = "button" + i3.ToString();
    	lmcButton[i3].Width = textBox1.Width;
    	lmcButton[i3].Text = caption[i3];
    	lmcButton[i3].Click += new System.EventHandler(button_action_Click);
    	this.Controls.Add(lmcButton[i3]);
	}

//processor
    int pos_cpu = label1.Left; 

    string[] cpu_caption = 
                        {"Processor",
                        "Program Counter:",
                        "Accumulator:",
                        "Input:",
                        "Output:"};

	int i1 = 0;
	int max = 0;

    // max is taken before AutoSize and Text are set, so it uses the label's default width. Values
    // are placed at that x.
    foreach (string str in cpu_caption)
    {  
        Label btnlabel = new Label();
        btnlabel.Left = pos_cpu;
        btnlabel.Top = 510 + i1 * 20;
        if (i1 == 0)
            btnlabel.ForeColor = Color.Blue;

        if (btnlabel.Left + btnlabel.Width > max)
            max = btnlabel.Left + btnlabel.Width;
        
        btnlabel.AutoSize = true;
        btnlabel.Text = str;
        this.Controls.Add(btnlabel);
        i1++;   
    }

    //position of processor values and add to form
    for (i1=0; i1 < cpu_label.Length; i1++ ) 
    { 
        cpu_label[i1] = new Label();
        cpu_label[i1].Left = max;
        cpu_label[i1].Top = 464 + i1 * 16;
        cpu_label[i1].Text = "0";
        cpu_label[i1].Visible = true;
        cpu_label[i1].AutoSize = true;
        this.Controls.Add(cpu_label[i1]);
    }

	//found have to set these position as not joining up properly
	cpu_label[0].Top = 530;
	cpu_label[1].Top = 550;
	cpu_label[2].Top = 570;
	cpu_label[3].Top = 590;

//Label3 - OUTPUT
	Label label3 = new Label();
	label3.AutoSize = true;
	label3.ForeColor = Color.Blue;
	label3.Top = 510;
	label3.Left = 340;
	label3.Text = "Output";
	this.Controls.Add(label3);

//Memo2 - output
	textBox2.Top = label3.Top + label3.Height + 4;
	textBox2.Left = label3.Left;
	textBox2.Multiline = true;
	textBox2.Name = "textBox2";
	textBox2.ReadOnly = true;
	textBox2.ScrollBars = ScrollBars.Vertical;
	textBox2.Size = new Size(121, 91);
	textBox2.Text = "Memo2";
	this.Controls.Add(textBox2);

//Label2 - Program_informationLMC
	Label label2 = new Label();
	label2.AutoSize = true;
	label2.ForeColor = Color.Green;
	label2.Top = label3.Top;
	label2.Left = 480;
	label2.AutoSize = true;
	label2.Text = "Program Information";
	this.Controls.Add(label2);

//Memo3 - output
	textBox3.Top = label2.Top + label2.Height + 4;
	textBox3.Left = label2.Left;
	textBox3.Multiline = true;
	textBox3.Name = "textBox3";
	textBox3.ReadOnly = true;
	textBox3.ScrollBars = ScrollBars.Vertical;
	textBox3.Size = new Size(261, 91);
	textBox3.Text = "Memo3";
	this.Controls.Add(textBox3);    

// now for RAM - a 10 by 10 grid of labels and boxes to show memory
    int j1 = 0;
    for (int i2=0;i2<10;i2++)
    {
        for (int j=0; j<10; j++)
        {
            // Box index j1 equals row*10 + column, so the grid reads 0..99 left to right and top
            // to bottom. Columns are 56 px apart.
            ram_label[j1] = new Label();
            ram_label[j1].Left = pos_cpu + j * 56;
            ram_label[j1].Top = textBox1.Top + 45 * i2;
            ram_label[j1].Text = j1.ToString();
            ram_label[j1].Visible = true;
            ram_label[j1].Height = 14;
            ram_label[j1].Width = 32;
            this.Controls.Add(ram_label[j1]);

            ram_txtbox[j1] = new TextBox();
            ram_txtbox[j1].Width = 40;
            ram_txtbox[j1].Left = pos_cpu + j * 56;
            ram_txtbox[j1].Top = ram_label[j1].Top + ram_label[j1].Height + 4;
            ram_txtbox[j1].Text = "";
            ram_txtbox[j1].Visible = true;
	
	        // Three characters bound what a box can hold, matching the three-digit instruction
	        // format.
	        ram_txtbox[j1].MaxLength = 3;
	        ram_txtbox[j1].TextChanged += new System.EventHandler(update_ram);
	        ram_txtbox[j1].Leave += new System.EventHandler(check_rambox);

            this.Controls.Add(ram_txtbox[j1]);
            j1++;
        }
    }

//sample code to start with..
//set initial memo box text and colors and reset everything

	textBox1.Text = "INP" + "\r\n" +
		"start OUT" + "\r\n" + 
		"SUB one" + "\r\n" +
		"BRP start" + "\r\n" +
		"HLT" + "\r\n" +
		"ten DAT 10" + "\r\n" + 
		"one DAT 1";

	//move cursor to end of text
	textBox1.SelectionStart = textBox1.Text.Length;

	// Setting the sample text fired TextChanged and cleared saved. It is restored here, so the
	// untouched sample does not count as unsaved.
	saved = true;
	this.set_title();

	textBox2.Text = "";
	textBox3.Text = "";
	ram_clear();
	ram_refresh();
	cpu_reset();
}
 
/////////////////////////////////////////////////////////
//                                                     //
//         ACTION - ADVERT BUTTON                      //
//                                                     //
/////////////////////////////////////////////////////////

	public void actionButton(object sender, EventArgs e)
	{
		//Cointiply or whatever
		string mybut = ((ToolStripButton)sender).Name;

		if (mybut == "coin")
			openwebpage("https://cointiply.com/r/REFERRAL_CODE");
		else if (mybut == "pound")
			openwebpage("https://www.topcashback.co.uk/ref/REFERRAL_CODE");
		else if (mybut == "faucet")
			openwebpage("https://faucetcrypto.com/r/REFERRAL_CODE");
	}

	/// <summary>
	/// UseShellExecute is needed on .NET to open a URL with the system's default handler. Any
	/// failure is swallowed and reported as false.
	/// </summary>
	private bool openwebpage(string myurl)
	{
		try
		{
		    ProcessStartInfo myproc = new ProcessStartInfo(myurl);
		    myproc.UseShellExecute = true; 
		    Process.Start(myproc);
		}
		catch 
		{
			return false;
		}

		return true;
	}

//check there's a value in ram box - common dfunctions in update_ram
	private void check_rambox(System.Object sender, EventArgs e)
	{
		for (int r=0;r<ram_txtbox.Length;r++)
		{
			if (sender == ram_txtbox[r])
			{
				if (ram_txtbox[r].Text.Length == 0)
				{
					ram_txtbox[r].Text = "0";
					ram[r] = 0;
				}
			}
		}
	}

//update ram if test changed in ram_textbox
	private void update_ram(System.Object sender, EventArgs e)
	{
		// Runs on every edit of a memory box, keeping ram[] in step with the text. Text that is
		// not a number is replaced by "0". number is 0 after a failed TryParse, so ram also gets 0.
		bool is_number;
		for (int r=0;r<ram_txtbox.Length;r++)
		{
			if (sender == ram_txtbox[r])
			{
				if (ram_txtbox[r].Text.Length > 0)
				{
					int number = 0;
					is_number = int.TryParse(ram_txtbox[r].Text, out number);
					if (!is_number) ram_txtbox[r].Text = "0";
					ram[r] = number;                
				}
				else
				{
					ram[r] = 0;
				}
			}
		}
	}

// as it says operate button on the main LMC form
	private void button_action_Click(object sender, EventArgs e) 
	{ 
		string mybut = ((Button)sender).Name;

		if (mybut == "button0") assemble_to_ram();
		else if (mybut == "button1") clear_assembly();
		else if (mybut == "button2") run_halt();
		else if (mybut == "button3") step_prog();
		else if (mybut == "button4") reset_pc();
		else if (mybut == "button5") clear_ram();
	} 


//assemble kode in assembly memo to RAM
	private void assemble_to_ram()
	{
		int j,lines;
		List<string> prog_codes = new List<string>();

		// Memory is wiped before assembling, so boxes not covered by the new program read 0 (HLT).
		ram_clear(); //wipe any old stuff;

		//grab lines of kode and make them as clean and tidy as possible - remove any empty lines
		foreach (string strLine in textBox1.Lines)
		{
			string lincode = strLine.Trim();

			if (lincode.Length > 0)
			{
				//putting an additional 0 on the end if missing such as 'label DAT'
				string[] parts = lincode.Split(' ');
				// A bare "label DAT" has exactly two words, so it becomes "label DAT 0" and later
				// stores 0.
				if ((parts.Length == 2) && (parts[1].ToUpper()== "DAT"))
				{
					lincode += " 0";
				}
				prog_codes.Add(lincode);
			}
		}

		textBox3.Clear();
		textBox3.AppendText("Labels Found" + "\r\n");
		textBox3.AppendText("-------------" + "\r\n");

		//check instructions - so now we have all labels 
		/////////////////////////////////////////////////////////
		List<string> labels = new List<string>();
		bool error = false;
		
		//grab the labels
		foreach (string mystring in prog_codes)
		{
			int space = mystring.IndexOf(" ");
			
			if (space > 0)
			{
				string label = mystring.Substring(0,space);
				
				//is string an instruction? or does it match an existing label?
				if (!is_instruction(label))
				{
					if (!labels.Contains(label))
					{
						labels.Add(label);
					}
					else
					{
						error = true;
						textBox3.AppendText("Error : Duplicate label [" + label + "]" + "\r\n");
					}
				}
			}
		}

		//look for any missing labels - have to do this after assigning labels above
		foreach (string mystring in prog_codes)
		{
			int last_space = mystring.LastIndexOf(" ");
			
			if (last_space > 0)
			{
				string label = mystring.Substring(last_space + 1);

				//is string a number or an instruction? or does it match an existing label?
				//if it's none of these things, there's no label to be found
				int number = -1;

				if (!int.TryParse(label, out number))
				{
					if (!is_instruction(label))
					{
						if (!labels.Contains(label))
						{
							error = true;
							textBox3.AppendText("Error : Label [" + label + "] not found!" + "\r\n");				
						}
					}
				}
			}
		}

		//memory holds only ram.Length lines
		if (prog_codes.Count > ram.Length)
		{
			error = true;
			textBox3.AppendText("Error : Program has more than " + ram.Length + " lines" + "\r\n");
		}

		//if errors found abort and display them
		if (error)
		{
			textBox3.AppendText("Errors found so aborting!" + "\r\n");
			ram_refresh();
			return;
		}

		//OK labels all valid and there are no errors - so replace with address locations where necessary

		int count_label = 0;
		int loc = 0; //the location
		
		// loc increases on every line, so each label gets its line index as its address. In the
		// sample, "start OUT" is line 1, so "BRP start" becomes "BRP 1".
		for (int i1=0; i1<prog_codes.Count; i1++)
		{
			string mystring = prog_codes[i1];

			int space = mystring.IndexOf(" ");

			if (space > 0)
			{
				string label = mystring.Substring(0,space);
				
				//is string an instruction? or does it match an existing label?
				if (!is_instruction(label))
				{
					textBox3.AppendText("[" + label + "] Address = " + loc.ToString() + "\r\n");
					
					//remove the label from the instruction line
					prog_codes[i1] = prog_codes[i1].Substring(space + 1);
					                    
                    //there will be other lines using this label - so need to substitute to correct address
                    //change it from a branch to a line number => 600 to maybe jump to 21 cf. 604
			        for (int i2 = 0; i2 < prog_codes.Count; i2++)
			        {
                        string line_label = prog_codes[i2];
                        				
                        int last_space = line_label.LastIndexOf(" ");                        
                        line_label = line_label.Substring(last_space + 1);

						// Only the last word of each line is compared, and only on lines that
						// contain a space. A mnemonic word therefore never gets rewritten as an
						// address.
						if (last_space > 0)
						{	
							if (line_label == label)
							{
							prog_codes[i2] = prog_codes[i2].Substring(0, last_space) + " " + loc.ToString();
							}
						}
			        }
					count_label++;
				}
			}
			loc++;
		}

		//chack if there are labels to be displayed and remove them from the output in the 'the program ...' etc.
		if (count_label > 0)
		{
			textBox3.AppendText("\r\n" + "Program with labels replaced" + "\r\n");
			textBox3.AppendText("-----------------------------" + "\r\n");

			foreach (string s in prog_codes)
			{
				textBox3.AppendText(s + "\r\n");
			}
		}
		else textBox3.AppendText("No labels found..." + "\r\n");

        //go through prog_codes and convert them to RAM values (as per LMC mnemonics)
        loc = 0;
        lines = prog_codes.Count - 1;

        // Opcode encoding is the hundreds digit plus the operand. For example, ADD 12 becomes 112,
        // BRP 1 becomes 801 and DAT 10 stores 10 as is.
        for (j=0; j<=lines; j++)
        {
            int space = prog_codes[j].IndexOf(" ");
            if (space > 0)
            {
                //instructions with memory locations
                string instruc = prog_codes[j].Substring(0, space).ToUpper();
                int value = int.Parse(prog_codes[j].Substring(space + 1));

                if (instruc.Equals("ADD"))
			    {
					ram[loc] = 100 + value;
			    }  
                    
                if (instruc.Equals("SUB"))
			    {
					ram[loc] = 200 + value;
			    }
                    
                if (instruc.Equals("STA"))
			    {
					ram[loc] = 300 + value;
			    }
                    
                if (instruc.Equals("LDA"))
			    {
					ram[loc] = 500 + value;
			    }
                    
                if (instruc.Equals("BRA"))
			    {
					ram[loc] = 600 + value;
			    }
                    
                if (instruc.Equals("BRZ"))
			    {
					ram[loc] = 700 + value;
			    }
                    
                if (instruc.Equals("BRP"))
			    {
					ram[loc] = 800 + value;
			    }

                if (instruc.Equals("DAT"))
			    {
					ram[loc] = value;
			    } 
            }
            else //instructions with no memory location
            {
                // Operand-free mnemonics map to fixed codes: INP is 901, OUT is 902 and HLT is 0.
                string instruc = prog_codes[j].ToUpper();

                if (instruc.Equals("INP"))
                    ram[loc] = 901;
                    
                if (instruc.Equals("OUT"))
                    ram[loc] = 902;
                    
                if (instruc.Equals("HLT"))
                    ram[loc] = 0;
            }

            loc++;
        }
 
		ram_refresh();
	}


	//clear the assembler 
	private void clear_assembly()
	{
		//clear text in textbox1 as well as current_file and saved
		textBox1.Clear();
		// Clearing the text marks it unsaved and detaches the file, so the next Save asks for a
		// name.
		current_file = "";
		saved = false;
		this.set_title();
	}


	private void run_halt()
	{
		// Starting a run always resets the CPU, so execution begins at box 0 with an empty
		// accumulator. Halting only sets the state, and the next tick does the cleanup.
		if (cpu.state == mystate.HALT)
		{
			cpu_reset();
			cpu_refresh();

			cpu.state = mystate.RUN;

			//reset output box
			textBox2.Clear();

			//append instruction to display running
			textBox3.AppendText("\r\n");
			textBox3.AppendText("Running Program" + "\r\n" );
			textBox3.AppendText("---------------" + "\r\n");

			//turn buttopns off and turn timer on
			lmcButton[0].Enabled = false; //Assemble
			lmcButton[1].Enabled = false; //Clear
			lmcButton[3].Enabled = false; //Step
			lmcButton[4].Enabled = false; //Reset PC
			lmcButton[5].Enabled = false; //Clear RAM
			timer1.Enabled = true;
		}
		else
		{
			cpu.state = mystate.HALT;
			textBox3.AppendText("HALTED BY USER!" + "\r\n" );
		}
	}

	private void step_prog()
	{
		cpu.state = mystate.STEP;
		timer1.Enabled = true;
	}

	//reset program counter and clear the accumulator
	private void reset_pc()
	{
		cpu_reset();
		cpu_refresh();

		//clear output box and program info box
		textBox2.Clear();
		textBox3.Clear();

		//set all of the memory locations back to their default color
		for (int i=0;i<ram_txtbox.Length;i++)
		{
			ram_txtbox[i].BackColor = SystemColors.Window;
		}
	}

	private void clear_ram()
	{
		cpu_reset();
		cpu_refresh();

		//clear output box and program info box
		textBox2.Clear();
		textBox3.Clear();

		ram_clear();
		ram_refresh();

		//set all of the memory locations back to their default color
		for (int i=0;i<ram_txtbox.Length;i++)
		{
			ram_txtbox[i].BackColor = SystemColors.Window;
		}
	}


/////////////////////////////////////////////////////////
//                                                     //
//         CONTROLLED BY TIMER                         //
//                                                     //
/////////////////////////////////////////////////////////

	private void timer1_Tick(object sender, EventArgs e)
	{
		switch (cpu.state)
		{
		    case mystate.RUN: 
		        {
					run_prog();
		    		break;
		        }

		    // STEP runs exactly one instruction and then sets HALT. run_prog has re-enabled the
		    // timer, so the next tick enters the HALT case, which stops the timer and re-enables
		    // the buttons.
		    case mystate.STEP: 
		        {
					run_prog();
					cpu.state = mystate.HALT;
		    		break;
		        }
		    // The timer stays on until a tick sees HALT. This tick is the only place that turns
		    // the buttons back on after a run or a step.
		    case mystate.HALT: 
		        {
					timer1.Enabled = false;

					//enable all buttons again
					for (int i=0; i<lmcButton.Length; i++)
					{
						lmcButton[i].Enabled = true;
					}

		    		break;
		        }		        
		}        
	} 


/////////////////////////////////////////////////////////
//                                                     //
//   FILE- OPEN/SAVE/SAVE-AS/EXPORT-AS-CSV/EXIT        //
//                                                     //
/////////////////////////////////////////////////////////

//add funtions to load lmc program files in

	private void openToolStripMenuItem_Click(object sender, EventArgs e)
	{
	// Displays an OpenFileDialog so the user can open the file 'lmc'.
		using (OpenFileDialog openFileDialog1 = new OpenFileDialog())
		{
			string fline;

			openFileDialog1.Filter = "LMC files|*.lmc";
			openFileDialog1.FilterIndex = 0;
			openFileDialog1.RestoreDirectory = true;

			if(openFileDialog1.ShowDialog() == DialogResult.OK)
			{
				string filename = openFileDialog1.FileName;

				if(File.Exists(filename))
				{
					// Clearing and appending fire TextChanged, which marks the program unsaved.
					// saved is therefore set back to true only after loading finishes.
					textBox1.Clear(); 

					using (StreamReader myreader = new StreamReader(filename))
					{
						while((fline = myreader.ReadLine()) != null)
						{
							this.textBox1.AppendText(fline + "\r\n");
						}

						myreader.Close();
					}

					//bit added to manage caption to the form and filename
					current_file = filename;
					saved = true;
					this.set_title();
				}				
			}
		}
	}

	private void save_file(string filename)
	{
		using (StreamWriter mywriter = new StreamWriter(filename, false))
		{
			foreach(string line in this.textBox1.Lines)
			{
				mywriter.WriteLine(line);
			}
			
			mywriter.Close(); 
		}
		
		//important to keep file name for saving later
		current_file = filename; 
		saved = true;
		this.set_title();
	}
	
	//hilarious - it's easier to remove [] parameters to this function and use current_file!
	private void set_title()
	{
		if (current_file != "")
		{
			this.Text = current_file + " - " + prog_name;
			
			if (!saved) this.Text = this.Text + " [unsaved]";
		}
		else 
		{
			if (!saved)
			{
				this.Text = "Untitled - " + prog_name + " [unsaved]";
			}
		    else //changed to maintain my title
		    {
		        this.Text = prog_name + " " + prog_version + " " + prog_author + " (" + prog_url + ")";
		    }
		}
	}
	
	private void saveToolStripMenuItem_Click(object sender, EventArgs e)
	{
		//if file is not already associated with a location it needs to be saved for the first time - e.g. 'Save As'
		if (current_file.Equals(""))
			save_as();
		else
			save_file(current_file);
	}
	
	private void saveAsToolStripMenuItem_Click(object sender, EventArgs e)
	{
		save_as();
	}
	
	//save file as 'file.lmc'
	private void save_as()
	{
		using (SaveFileDialog sf = new SaveFileDialog())
		{
			sf.Filter = "LMC files|*.lmc";
			sf.DefaultExt = "lmc";
			sf.Title = "Save";
		
			if (sf.ShowDialog() == DialogResult.OK)
			{
				save_file(sf.FileName);			
			}
	    
	    }
	}

	//set 'not saved' if text has changed
	private void textBox1_TextChanged(object sender, EventArgs e)
	{
		saved = false;
		this.set_title();
	}

	private void exitToolStripMenuItem_Click(object sender, EventArgs e)
	{
		Close();	
	}

	//check to see unsaved program
	private void Form1_FormClosing(object sender, FormClosingEventArgs e)
	{
		string progkode = textBox1.Text.Trim();

		// The prompt appears only if the program has non-blank text and unsaved edits. Answering
		// No cancels the close.
		if ((progkode.Length > 0) && (!saved))
		{
		    DialogResult dialogResult = MessageBox.Show("This program has not been saved, do you really want to exit?", "Are you sure?", MessageBoxButtons.YesNo );
		    if(dialogResult == DialogResult.No)

		    { 
				e.Cancel = true;
		    }
		}
	}

	/// <summary>
	/// Exports the box texts, not ram[]. The result is ten lines of ten values in box order, each
	/// value followed by a comma, including the last.
	/// </summary>
	private void exportAsCSVToolStripMenuItem_Click(object sender, EventArgs e)
	{
// Displays a SaveFileDialog so the user can export the RAM to a 'csv' file.
		using (SaveFileDialog sf = new SaveFileDialog())
		{
			sf.Filter = "CSV files|*.csv";
			sf.DefaultExt = "csv";
			sf.Title = "Export RAM as CSV";
		
			if (sf.ShowDialog() == DialogResult.OK)
			{
				string filename = sf.FileName;
				
				using (StreamWriter mywriter = new StreamWriter(filename, false))			
				{	
					StringBuilder csvcontent = new StringBuilder();
   					int row_count = 0;

					for (int i=0; i<10; i++)
					{
					csvcontent.Length = 0;

					for (int j=0; j<10; j++)
					{
						csvcontent.Append(ram_txtbox[row_count].Text);
						csvcontent.Append(",");

						row_count++;
				    }
					mywriter.WriteLine(csvcontent);
					}				    
				}	
			}
		}
	}

	private void aboutToolStripMenuItem_Click(object sender, EventArgs e)
	{
		openwebpage(prog_url);
	}

///////////////////////////////////////////////////////
//													 //
//                     MAIN CALL                     //
//                                                   //
///////////////////////////////////////////////////////		
		
		[STAThread]
		public static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run(new Form1());
		}
	}
}
